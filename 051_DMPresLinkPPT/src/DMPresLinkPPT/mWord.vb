' Tells whether a document object is hosted in Internet Explorer by reading its container's name
' late-bound. A failed read yields an empty name, so the answer is then False.
Imports Microsoft.Office.Interop.Word
Imports EvtaTra
Imports DMPresLinkPPT.AddInState

Namespace DMPresLinkPPT
Module mWord

    ''' <summary>
    ''' The debugger won't step into this routine, where the late-bound Container read may throw.
    ''' </summary>
    <DebuggerStepThrough()> _
    Private Function GetContainerName(ByVal doc As Object) As String
        Try
            GetContainerName = doc.Container.Name
        Catch ex As Exception
            GetContainerName = ""
        End Try

    End Function

    Private Function IsContainedInIE(ByVal doc As Object) As Boolean
        Try
            IsContainedInIE = (GetContainerName(doc) = "Microsoft Internet Explorer")

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            IsContainedInIE = False
        End Try

    End Function

End Module

End Namespace
