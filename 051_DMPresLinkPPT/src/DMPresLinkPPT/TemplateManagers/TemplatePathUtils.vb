Imports System.IO
Imports System.Web

Namespace DMPresLinkPPT.TemplateManagers
Public Module TemplatePathUtils

    ''' <summary>
    ''' Example: root path "/sites/T/Templates" and item path
    ''' "/sites/T/Templates/Win10/My%20Theme.thmx" give localTemplateRoot\Win10\My Theme.thmx.
    ''' UrlDecode also turns "+" into a space.
    ''' </summary>
    Public Function ConvertTemplateFileUrlToLocalPath(serverTemplateRootUrl As String, fullUrl As String, localTemplateRoot As String) As String
        Dim templateRootAbolutePath As New Uri(serverTemplateRootUrl)

        ' Converts dir path to file system path
        Dim rootPath = HttpUtility.UrlDecode(
            templateRootAbolutePath.AbsolutePath.Replace("/"c, "\"c))

        Dim fileFullUrl As New Uri(fullUrl)
        Dim filePath = HttpUtility.UrlDecode(
            fileFullUrl.AbsolutePath.Replace("/"c, "\"c))

        ' The current item is under the templates root, we only want the relative path
        If filePath.IndexOf(rootPath, StringComparison.OrdinalIgnoreCase) > -1 Then
            filePath = filePath.Substring(rootPath.Length)
        End If

        ' Path.Combine returns the second argument alone when it starts with a backslash, so this
        ' trim keeps the result under localTemplateRoot.
        filePath = filePath.TrimStart("\"c)

        ' We need to convert to "path" used when saving to local dir
        Return Path.Combine(localTemplateRoot, filePath)
    End Function
End Module
End Namespace
