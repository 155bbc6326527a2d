''' <summary>
''' Empty hot-key handler: the samples file name is always empty and every update or show call does
''' nothing.
''' </summary>
Public Class diHotKeys
    Implements DMInterfaces.IHotKeyHandler

    Public Function SamplesFileFullName() As String Implements DMInterfaces.IHotKeyHandler.SamplesFileFullName
        Return ""
    End Function

    Public Sub UpdateExamplesFile(keys As Boolean) Implements DMInterfaces.IHotKeyHandler.UpdateExamplesFile

    End Sub

    Public Sub ShowSample(rangeName As String) Implements DMInterfaces.IHotKeyHandler.ShowSample

    End Sub

    Public Sub UpdateUserSettings() Implements DMInterfaces.IHotKeyHandler.UpdateUserSettings

    End Sub

End Class
