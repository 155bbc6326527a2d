' Exception for an unusable repository path; the private constructor forces creation through
' FromPath, which quotes the path in its message.
Namespace Exceptions
Public Class InvalidPathToDmsRepositoryException
    Inherits Exception

    Private Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Shared Function FromPath(path As String) As InvalidPathToDmsRepositoryException
        Return New InvalidPathToDmsRepositoryException($"The given path is invalid: '{path}'.")
    End Function

End Class
End Namespace
