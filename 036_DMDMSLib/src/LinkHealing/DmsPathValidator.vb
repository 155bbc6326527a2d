' Rejects any path that doesn't parse as an absolute URI by throwing the repository-path exception
' built from that path.
Imports DMDMSLib.Exceptions

Namespace LinkHealing
Public Module DmsPathValidator


    Public Sub Validate(ByVal path As String)
        If Not Uri.TryCreate(path, UriKind.Absolute, Nothing) Then
            Throw InvalidPathToDmsRepositoryException.FromPath(path)
        End If
    End Sub

End Module
End Namespace
