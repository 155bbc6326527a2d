Imports DMVBLibB
Imports EvtaTra.UIControls.VBCompatibleControls

Partial Public Class fNamedRange
    Inherits CompatibleWindow

    ''' <summary>
    ''' Public so the caller can read the chosen name and whether the user cancelled.
    ''' </summary>
    Public NameToUse As String
    Public Cancelled As Boolean

    Private gCulledDetailList As Object
    Private gStdTags As iStdTags
    Private gEvents As Boolean
End Class
