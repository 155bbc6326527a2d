' Plain container for a text run's font name, size, colour, style flags, paragraph spacing and
' bounding height, with no behaviour.
Imports DMXLLibB = DMXLLibB_NET.mXLLibB


Namespace DMPresLinkPPT
Public Class cTextFormatInfo
    Public FontName As String
    Public FontSize As Integer
    Public FontColor As Integer '*** changed from Long due to comp error ***
    Public Bold As Boolean
    Public Italic As Boolean
    Public Underline As Boolean
    Public Shadow As Boolean
    Public SpaceBefore As Single
    Public SpaceAfter As Single
    Public BoundHeight As Double
    Public LineSpacing As Single
End Class
End Namespace
