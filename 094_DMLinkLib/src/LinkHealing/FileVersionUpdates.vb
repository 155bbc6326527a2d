' Holds the outcome of resolving a source's version: a replacement file name or a locate error
' code, whichever its constructor received, while the other stays Nothing.
Namespace LinkHealing

    Public Class FileVersionUpdates
        Public ReadOnly Property SelectedVersionFileName As String

        Public ReadOnly Property ErrorLocateResult As Integer?

        Public Sub New(ByVal errorLocateResult As Integer)
            Me.ErrorLocateResult = errorLocateResult
        End Sub

        Public Sub New(ByVal selectedVersionFileName As String)
            Me.SelectedVersionFileName = selectedVersionFileName
        End Sub
    End Class
End Namespace
