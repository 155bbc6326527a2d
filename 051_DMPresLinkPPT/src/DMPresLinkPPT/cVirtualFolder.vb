' A named folder with a list of file names and a default-link flag; two folders are equal when
' their names match, ignoring case.
Namespace DMPresLinkPPT
Public Class cVirtualFolder
    Implements IEquatable(Of cVirtualFolder)

    Public FolderName As String
    Public Files As List(Of String)
    Public LinkByDefault As Boolean

    Public Overloads Function Equals(other As cVirtualFolder) As Boolean Implements IEquatable(Of cVirtualFolder).Equals
        Return String.Equals(FolderName, other.FolderName, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
End Namespace
