Imports System.IO
Imports DMPresLinkPPT.TemplateManagers
Imports DMVBLibB
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models

Namespace DMPresLinkPPT.TemplateManagers.TemplateFiles
''' <summary>
''' Base for one local template item: its path, its last write time and whether it exists.
''' Subclasses decide whether the server copy should replace it.
''' </summary>
Public MustInherit Class TemplateFileBase

    Public ReadOnly LocalPath As String
    Public ReadOnly LastModified As Date?
    Public ReadOnly ExistsInLocalTemplateFolder As Boolean

    Public MustOverride Function ShouldDownloadFromServer(serverLastModified As Date) As Boolean

    Public Sub New(ByVal clientPath As String, ByVal clientLastModified As DateTime?, ByVal existsInClient As Boolean)
        If clientPath Is Nothing Then Throw New ArgumentNullException(NameOf(clientPath))
        If String.IsNullOrWhiteSpace(clientPath) Then
            Throw New ArgumentException($"The '{NameOf(clientPath)}' should not be whitespace.")
        End If
        ' Rule kept by every instance: a missing file never carries a date. The factory passes
        ' Nothing for missing paths for this reason.
        If Not existsInClient AndAlso clientLastModified.HasValue Then
            Throw New InvalidOperationException("The template file must not have a last modified date when the file does not exist locally")
        End If

        Me.LocalPath = clientPath
        Me.LastModified = clientLastModified
        Me.ExistsInLocalTemplateFolder = existsInClient
    End Sub

    ''' <summary>
    ''' Currently, we want to preserve the following items:
    ''' 1) Items from server
    ''' 2) Items in a folder named "Backup"
    ''' 3) Images, if the "copy images" option is not selected
    ''' </summary>
    Public Function ShouldPreserveLocalItem(ByVal isFolder As Boolean, ByVal fileItems As IEnumerable(Of TemplateDirDriveItem), ByVal serverTemplateRootUrl As String, ByVal localTemplateRoot As String, ByVal shouldCopyImages As Boolean, ByVal ignoreThemesXml As Boolean, ByVal ignoreRootXmls As Boolean) As Boolean
        ' Checks run in order and the first match wins. An item still present on the server is
        ' kept whatever folder it sits in.
        If ExistsInTemplateDirDriveItems(LocalPath, isFolder, fileItems, serverTemplateRootUrl, localTemplateRoot) Then
            'Preserve if this local item path exists in server list
            Return True
        ElseIf iFile.IsPathContainingSubfolder(LocalPath, "Backup") Then
            'Preserve "Backup" path (we keep this forever)
            Return True
        ElseIf Not shouldCopyImages AndAlso iFile.IsPathContainingSubfolder(LocalPath, "Images") Then
            'Preserve images when setting is disabled AND we do_not_have_an_update_for_this_image (so would not have downloaded found above)
            Return True
        ElseIf ignoreThemesXml AndAlso Not isFolder AndAlso LocalPath.EndsWith("Themes.xml", StringComparison.OrdinalIgnoreCase) Then
            'Preserve user themes xml if required
            Return True
        ElseIf ignoreRootXmls AndAlso Not isFolder AndAlso TemplateManager.TemplateRootXmls.Contains(Path.GetFileName(LocalPath), StringComparer.OrdinalIgnoreCase) Then
            'Preserve root xml files
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A server item matches only if it is the same kind (file or folder), is not marked deleted,
    ''' and maps to the same local path, ignoring case. Items with a blank URL never match. One
    ''' leading backslash is trimmed from the local path before comparing.
    ''' </summary>
    Friend Shared Function ExistsInTemplateDirDriveItems(ByVal localItemPath As String, ByVal isFolder As Boolean, ByVal fileItems As IEnumerable(Of TemplateDirDriveItem), ByVal serverTemplateRootUrl As String, ByVal localTemplateRoot As String) As Boolean
        Return fileItems.ToList.Exists(Function(item)
                                           If String.IsNullOrWhiteSpace(item.FullUrl) Then
                                               Return False
                                           End If
                                           Dim itemPath = TemplatePathUtils.ConvertTemplateFileUrlToLocalPath(serverTemplateRootUrl, item.FullUrl, localTemplateRoot)
                                           Return item.IsFolder = isFolder AndAlso
                                               String.Equals(itemPath, localItemPath.TrimStart("\"c), StringComparison.OrdinalIgnoreCase) AndAlso
                                               Not item.WasDeleted
                                       End Function)
    End Function

    Protected Function ShouldDownloadFile(ByVal serverLastModified As DateTime) As Boolean
        ' A missing file, or one with no known write time, is always downloaded. Otherwise the server copy must be strictly newer.
        ' For example, server 10:05 against local 10:00 gives True, and equal times give False.
        Return Not Me.ExistsInLocalTemplateFolder OrElse Not Me.LastModified.HasValue OrElse (serverLastModified > Me.LastModified.Value)
    End Function

End Class
End Namespace
