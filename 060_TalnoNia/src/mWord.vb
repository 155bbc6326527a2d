' Tells whether a Word document is shown inside Internet Explorer by comparing the name of its
' container. The late-bound lookup needs Option Strict Off, and a failure gives an empty name or
' False instead of throwing.
Option Strict Off
Option Explicit On

Imports EvtaTra.Utilities
Imports Word = Microsoft.Office.Interop.Word
Module mWord

    Private Function IsContainedInIE(ByVal doc As Object) As Boolean
        Try
            IsContainedInIE = GetContainerName(doc) = "Microsoft Internet Explorer"

        Catch e As System.Exception
            Logger.LogError(e)
            IsContainedInIE = False
        End Try
    End Function 'IsContainedInIE
    <DebuggerStepThrough()>
    Private Function GetContainerName(ByVal doc) As String
        Try
            GetContainerName = doc.Container.Name

        Catch
            GetContainerName = ""
        End Try
    End Function 'GetContainerName

End Module
