''' <summary>
''' Converts between a packed VB color number, with red in the lowest byte, and a WPF
''' SolidColorBrush.
''' </summary>
Module TypeConvertor
    Public Function GetSolidColorBrushFromVBColor(ByVal vColor As Long) As Windows.Media.SolidColorBrush
        Dim vR As Integer
        Dim vG As Integer
        Dim vB As Integer
        ' Takes one byte per channel: 65535 gives red 255, green (65535 \ 256) Mod 256 = 255 and
        ' blue 0.
        vR = vColor Mod 256
        vG = vColor \ 256 Mod 256
        vB = vColor \ 256 \ 256 Mod 256
        Dim vSolidColorBrush As New Windows.Media.SolidColorBrush(Windows.Media.Color.FromRgb(CByte(vR), CByte(vG), CByte(vB)))
        GetSolidColorBrushFromVBColor = vSolidColorBrush
    End Function
    Public Function GetVBColorFromSolidColorBrush(ByVal vBrush As Windows.Media.SolidColorBrush) As Long
        ' RGB packs the channels back into the same layout.
        GetVBColorFromSolidColorBrush = RGB(CInt(vBrush.Color.R), CInt(vBrush.Color.G), CInt(vBrush.Color.B))
    End Function
End Module
