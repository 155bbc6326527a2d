Imports DMLinkLib.BrowseFiles
Imports DMPresLinkPPT.Extensions
Namespace DMPresLinkPPT
''' <summary>
''' View model of the Insert Slides setup form: its Add File(s) split button and the virtual
''' folders whose files the tree lists.
''' </summary>
Partial Public Class fInsertSlideSetupViewModel
    Implements IDisposable

    Public ReadOnly Property SplitButtonViewModel As BrowseFilesViewModel
    Public ReadOnly Property VirtualFolders As List(Of cVirtualFolder)

    Public Sub New(ByVal addSharePointOnlineFilesCommand As Windows.Input.ICommand, ByVal addLocalFilesCommand As Windows.Input.ICommand, ByVal virtualFolders As List(Of cVirtualFolder))
        _VirtualFolders = If(virtualFolders, New List(Of cVirtualFolder))
        _SplitButtonViewModel = New BrowseFilesViewModel(New Dictionary(Of BrowseOption, BrataRex.MenuItemDataModel) From
                {
                    {BrowseOption.SharePointOnline, New BrowseCloudMenuItemDataModel(addSharePointOnlineFilesCommand, "Add File(s)", "Browse SharePoint Online", BrowseOption.SharePointOnline, "pack://application:,,,/BrataRex;component/Resources/Images/cloud.png")},
                    {BrowseOption.LocalDrive, New BrowseDeviceMenuItemDataModel(addLocalFilesCommand, "Add File(s)", "Browse This Device", BrowseOption.LocalDrive, "pack://application:,,,/BrataRex;component/Resources/Images/device.png")}
                },
                True)
    End Sub

    ''' <summary>
    ''' Finds the virtual folder shown under the given (friendly) node text.
    ''' </summary>
    Public Function FindFolder(ByVal folderName As String, ByRef folder As cVirtualFolder) As Boolean
        folder = VirtualFolders.FirstOrDefault(Function(f) String.Equals(f.FolderName, folderName, StringComparison.OrdinalIgnoreCase))
        Return folder IsNot Nothing
    End Function

    ''' <summary>
    ''' Adds the files whose names no folder holds yet to the folder and under its node; the
    ''' names already present are reported once.
    ''' </summary>
    Public Sub AddFilesToFolder(ByVal folder As cVirtualFolder, ByVal fileFullNames As List(Of String), ByVal folderNode As Windows.Forms.TreeNode)
        If folder.Files Is Nothing Then folder.Files = New List(Of String)
        Dim found = VirtualFolders.FindNewUniqueFullNamesAndDuplicateFilenames(fileFullNames)
        For Each fileFullName As String In found.unique
            folder.Files.Add(fileFullName)
            folderNode.Nodes.Add(fileFullName, IO.Path.GetFileName(fileFullName), 2, 2)
        Next
        If found.duplicates.Any() Then
            oDMVBLib.iScreen.DMMsgBox("", "File name already exists: " & vbCrLf & String.Join(vbCrLf, found.duplicates), MsgBoxStyle.Exclamation, mConst.dmPlainCaption)
        End If
        folderNode.Expand()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _SplitButtonViewModel?.Dispose()
    End Sub
End Class
End Namespace
