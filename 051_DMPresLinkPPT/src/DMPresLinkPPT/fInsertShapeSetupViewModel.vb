' Backs a setup dialog whose tree view lists category folders and their presentation files,
' letting the user link a category to a local or SharePoint Online folder and add presentation
' files into a category's folder. Two split-button view models carry the browse commands for each
' source, and AddFolder and AddFiles perform the picks, update the tree and then refresh the
' matching split button. AddFolder writes an ImageFilePath.xml record for the linked folder and,
' for SharePoint, starts a background sync through the download manager. AddFiles copies local
' files at once but only queues SharePoint files, handing them to the download service after the
' tree nodes are already added. Tree nodes keep a full path or URL in Name, which the selection
' checks test against the file system.
Imports System.IO
Imports System.Xml.Linq
Imports BrataRex.FilePicker.Models
Imports DMLinkLib.BrowseFiles
Imports DMPresLinkPPT.VBAForms.InsertShapes
Imports EvtaTra.Utilities
Imports DMUtilities.XmlHelper
Imports BelreVo.Office.Productivity.Core.Clients.Downloads
Imports BelreVo.Utilities.DMCommon
Imports BelreVo.Utilities.Office
Imports EvtaTra.Utilities.ExtensionMethods
Imports Logger = EvtaTra.Utilities.Logger
Namespace DMPresLinkPPT
Partial Public Class fInsertShapeSetupViewModel
    Implements IDisposable

    Private _splitButtonViewModelSelectLocation As BrowseFilesViewModel
    Private _splitButtonViewModelAddFiles As BrowseFilesViewModel
    Private ReadOnly _template As cTemplate
    Private ReadOnly _directoryService As IDirectoryService
    Private ReadOnly _downloadService As IAsyncSharePointOnlineFilesDownloader
    Private ReadOnly _doEnabling As Action
    ''' <summary>
    ''' Both image constants hold the same index, so added nodes show the same image whether
    ''' selected or not.
    ''' </summary>
    Public Const SELECTED_IMAGE_INDEX As Integer = 2
    Public Const IMAGE_INDEX As Integer = 2
    ''' <summary>
    ''' Limit passed to ShortenTextFormatting for folder node text; when the shortened text differs
    ''' from the full path, the full path becomes the tooltip.
    ''' </summary>
    Private Const MAX_PATH_LENGTH As Integer = 30
    Public ReadOnly Property InsertShapesDownloadManager As IInsertShapesDownloadManager

    Public Overridable Property SplitButtonViewModelSelectLocation As BrowseFilesViewModel
        Get
            Return _splitButtonViewModelSelectLocation
        End Get
        Friend Set(ByVal value As BrowseFilesViewModel)
            ' The value is stored only when it is a different reference; no change notification is
            ' raised either way.
            If _splitButtonViewModelSelectLocation IsNot value Then
                _splitButtonViewModelSelectLocation = value
            End If
        End Set
    End Property

    Public Property SplitButtonViewModelAddFiles As BrowseFilesViewModel
        Get
            Return _splitButtonViewModelAddFiles
        End Get
        Private Set(ByVal value As BrowseFilesViewModel)
            If _splitButtonViewModelAddFiles IsNot value Then
                _splitButtonViewModelAddFiles = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Convenience overload that supplies Template, a new DirectoryService and a new
    ''' SharePointOnlineFilesDownloader, then defers all checks and setup to the Friend overload.
    ''' </summary>
    Public Sub New(ByVal addSharePointOnlineFolderCommand As Windows.Input.ICommand, ByVal addLocalFolderCommand As Windows.Input.ICommand,
                   ByVal addSharePointOnlineFilesCommand As Windows.Input.ICommand, ByVal addLocalFilesCommand As Windows.Input.ICommand,
                   ByVal doEnabling As Action, ByVal insertShapesDownloadManager As IInsertShapesDownloadManager)
        Me.New(addSharePointOnlineFolderCommand, addLocalFolderCommand, addSharePointOnlineFilesCommand, addLocalFilesCommand,
               Template, New DirectoryService(), doEnabling, insertShapesDownloadManager, New SharePointOnlineFilesDownloader())
    End Sub

    ''' <summary>
    ''' Overload that takes every dependency directly, so tests can substitute the directory
    ''' service, template and downloader.
    ''' </summary>
    Friend Sub New(ByVal addSharePointOnlineFolderCommand As Windows.Input.ICommand, ByVal addLocalFolderCommand As Windows.Input.ICommand,
                   ByVal addSharePointOnlineFilesCommand As Windows.Input.ICommand, ByVal addLocalFilesCommand As Windows.Input.ICommand,
                   ByVal template As cTemplate, ByVal directoryService As IDirectoryService, ByVal doEnabling As Action,
                   ByVal insertShapesDownloadManager As IInsertShapesDownloadManager, ByVal downloadService As IAsyncSharePointOnlineFilesDownloader)
        If addSharePointOnlineFolderCommand Is Nothing Then Throw New ArgumentNullException(NameOf(addSharePointOnlineFolderCommand))
        If addLocalFolderCommand Is Nothing Then Throw New ArgumentNullException(NameOf(addLocalFolderCommand))
        If addSharePointOnlineFilesCommand Is Nothing Then Throw New ArgumentNullException(NameOf(addSharePointOnlineFilesCommand))
        If addLocalFilesCommand Is Nothing Then Throw New ArgumentNullException(NameOf(addLocalFilesCommand))
        ' Only the four commands and the download service are checked; doEnabling may be Nothing
        ' because AddFolder tests it before invoking.
        If downloadService Is Nothing Then Throw New ArgumentNullException(NameOf(downloadService))

        _template = template
        _directoryService = directoryService
        _doEnabling = doEnabling
        _downloadService = downloadService
        _InsertShapesDownloadManager = insertShapesDownloadManager

        ' Each split button maps both browse options to a menu item bound to that option's
        ' command, so one button serves SharePoint and local browsing for the same action.
        SplitButtonViewModelSelectLocation = New BrowseFilesViewModel(New Dictionary(Of BrowseOption, BrataRex.MenuItemDataModel) From
                {
                    {BrowseOption.SharePointOnline, New BrowseCloudMenuItemDataModel(addSharePointOnlineFolderCommand, "Select Location", "Browse SharePoint Online", BrowseOption.SharePointOnline, "pack://application:,,,/BrataRex;component/Resources/Images/cloud.png")},
                    {BrowseOption.LocalDrive, New BrowseDeviceMenuItemDataModel(addLocalFolderCommand, "Select Location", "Browse This Device", BrowseOption.LocalDrive, "pack://application:,,,/BrataRex;component/Resources/Images/device.png")}
                },
                True)

        SplitButtonViewModelAddFiles = New BrowseFilesViewModel(New Dictionary(Of BrowseOption, BrataRex.MenuItemDataModel) From
                {
                    {BrowseOption.SharePointOnline, New BrowseCloudMenuItemDataModel(addSharePointOnlineFilesCommand, "Add File(s)", "Browse SharePoint Online", BrowseOption.SharePointOnline, "pack://application:,,,/BrataRex;component/Resources/Images/cloud.png")},
                    {BrowseOption.LocalDrive, New BrowseDeviceMenuItemDataModel(addLocalFilesCommand, "Add File(s)", "Browse This Device", BrowseOption.LocalDrive, "pack://application:,,,/BrataRex;component/Resources/Images/device.png")}
                },
                True)
    End Sub

    ''' <summary>
    ''' Picks presentation files from the chosen source and adds each one under the selected
    ''' category node, using the file name alone as the target name.
    ''' </summary>
    Public Sub AddFiles(ByVal browseOption As BrowseOption, ByRef selectedNode As Windows.Forms.TreeNode, ByVal handle As IntPtr)
        Try
            Dim sFileList() As String
            Dim strNot As String = ""
            Dim sFile As String = ""

            Dim activeCategoryFriendlyName As String = ActiveCategory(selectedNode)
            Dim activeCategoryUnfriendlyName As String = mPPTDLL.UnfriendlyFolderName(activeCategoryFriendlyName)
            ' Special categories reject manual additions before any dialog opens;
            ' IsCategorySpecial applies the same test for callers.
            If mPPTDLL.IsSpecialCategory(activeCategoryUnfriendlyName) Then
                oDMVBLib.iScreen.DMMsgBox("",
                            "Cannot manually add files to this category." & vbCrLf &
                            "Try another category or click 'Add Folder' to create a new category.",
                            MsgBoxStyle.OkOnly, mConst.dmPlainCaption)
                Exit Sub
            End If

            Dim cloudFiles As New List(Of PickedDriveItem)
            Select Case browseOption
                Case BrowseOption.SharePointOnline
                    ' cloudFiles is kept beyond this block because its download URLs are needed
                    ' later to map each picked URL.
                    cloudFiles.AddRange(oDMVBLib.iFile.GetOpenFilesForCloud(handle, "", ".ppt,.pot,.pptx,.pptm,.potx,.potm", True))
                    sFileList = cloudFiles.Select(Function(x) x.FullPathUrl).ToArray
                Case BrowseOption.LocalDrive
                    sFileList = TryCast(oDMVBLib.iFile.GetOpenFilesFullName("", oDMVBLib.iFile.MyDocumentsFolderPath, oDMVBLib.iConst.dmFilterPPT, "txt", "BelreVo -- Choose File", True), String())
                Case Else
                    Throw New InvalidOperationException($"Unexpected browse option: {browseOption}")
            End Select

            ' An empty array, Nothing or an empty first entry is treated as a cancelled dialog,
            ' which also skips the split-button update at the end.
            If sFileList Is Nothing OrElse sFileList.Length = 0 OrElse sFileList(0) = "" Then
                Exit Sub
            End If

            If selectedNode Is Nothing Then Exit Sub

            ' Target folder is FolderCategories() joined with the category's unfriendly name; with
            ' root R and category C, picking ...\deck.pptx targets R\C\deck.pptx.
            Dim strCategory As String = FolderCategories() & "\" & mPPTDLL.UnfriendlyFolderName(activeCategoryFriendlyName)

            Dim selectedNodes = New List(Of (String, String))
            'Note that cloud file paths will be URLs, so we map them to their download URLs
            Dim urlToPicketDriveItemMap As Dictionary(Of String, String) = cloudFiles.ToDictionary(Function(x) x.FullPathUrl, Function(x) x.DownloadUrl)
            For ictr = 0 To UBound(sFileList)
                ' Per-file try lets one failed copy or lookup be logged while the remaining files
                ' are still processed.
                Try
                    Dim newLocalFilePath As String
                    Dim sourceFilePath As String = sFileList(ictr)
                    oDMVBLib.iString.SplitFileFullName(sourceFilePath, "", sFile) 'sFile is a file name only, no path
                    newLocalFilePath = strCategory & "\" & sFile

                    ' Name clashes are not overwritten; their target paths are collected in strNot
                    ' and reported together in one message after the loop.
                    If PPTFileExists(strCategory, sFile) Then
                        strNot = strNot & newLocalFilePath & vbCrLf
                    Else
                        Select Case browseOption
                            Case BrowseOption.SharePointOnline
                                ' SharePoint files are only queued as (download URL, local path)
                                ' pairs; the actual download starts after the loop.
                                selectedNodes.Add((urlToPicketDriveItemMap(sourceFilePath), newLocalFilePath))
                            Case BrowseOption.LocalDrive
                                FileSystem.FileCopy(sourceFilePath, newLocalFilePath)
                        End Select
                        ' The node key is the local target path, which FileNodeSelected later
                        ' tests with File.Exists; for SharePoint files the node appears before the
                        ' download has written the file.
                        selectedNode.Nodes.Add(newLocalFilePath, sFile, IMAGE_INDEX, IMAGE_INDEX)
                    End If
                Catch ex As Exception
                    Logger.LogError(Err.Description, ex)
                End Try
            Next
            selectedNode.Expand()

            ' Runs whenever any cloud file was picked, even if every one clashed and the queue is
            ' empty.
            If browseOption = BrowseOption.SharePointOnline AndAlso cloudFiles.Any() Then
                DownloadSharePointFiles(selectedNodes)
            End If

            If strNot <> "" Then
                oDMVBLib.iScreen.DMMsgBox("", "File name already exists for this category: " & vbCrLf & strNot, MsgBoxStyle.Exclamation, mConst.dmPlainCaption)
            End If

            SplitButtonViewModelAddFiles.UpdateMainSplitButton(browseOption)

        Catch ex As Exception
            Logger.LogError(Err.Description, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Links a folder to the category tree: prompts for a local or SharePoint folder, adds it as a
    ''' node under the root category node and records the folder path in the category's
    ''' ImageFilePath.xml.
    ''' </summary>
    Public Sub AddFolder(ByVal browseOption As BrowseOption, ByRef selectedNode As Windows.Forms.TreeNode, ByVal handler As IntPtr)
        Try
            Dim topLevelParent As Windows.Forms.TreeNode
            Dim result As String
            Dim startDir As String = GetRootPathByBrowseOption(browseOption)
            Dim file As PickedDriveItem = Nothing

            Select Case browseOption
                Case BrowseOption.SharePointOnline
                    file = PromptForCloudFolderDriveItem(handler, startDir)
                    ' A cancelled cloud picker yields Nothing, turned into an empty result so
                    ' nothing is added below.
                    result = If(file Is Nothing, String.Empty, file.FullPathUrl)
                Case BrowseOption.LocalDrive
                    result = PromptForLocalFolderFullName(startDir)
            End Select

            If Not String.IsNullOrEmpty(result) Then
                topLevelParent = selectedNode
                ' With a root category node selected, its first child is dropped before the folder
                ' node is added, as the comment below says.
                If topLevelParent IsNot Nothing AndAlso topLevelParent.Level = 0 Then
                    'if a top-level node is selected, remove the 'Click to Add Folder' node
                    If selectedNode.Nodes.Count >= 1 Then
                        topLevelParent.Nodes(0).Remove()
                    End If
                Else
                    ' With a deeper node selected, that node is removed and the new folder is
                    ' added under its root instead, so the selection is replaced.
                    Dim newTopLevelParent = GetTopLevelParent(topLevelParent)
                    topLevelParent.Remove()
                    topLevelParent = newTopLevelParent
                End If

                ' Local paths are shown through UseUNCs, while the XML written below keeps the
                ' path as picked.
                AddNodeWithToolTip(topLevelParent, If(browseOption = BrowseOption.LocalDrive, UseUNCs(result), result))
                Select Case browseOption
                    Case BrowseOption.SharePointOnline
                        ' The root node's Name is passed into the folder information, tying the
                        ' SharePoint link to that category.
                        Dim sharePointFolder As New SharePointLinkedFolderInformation(file.FullPathUrl, file.DriveId, file.Id, topLevelParent.Name, "")
                        GenerateXmlImageFileForSharePointPath(sharePointFolder)
                        ' The sync runs on the thread pool and is not awaited, so AddFolder
                        ' returns before it finishes.
                        Task.Run(Function() RunTrySyncFolderAsync(sharePointFolder))
                    Case BrowseOption.LocalDrive
                        GenerateXmlImageFileForLocalPath(result, topLevelParent)
                End Select
            End If

            ' Runs even when the dialog was cancelled, so the caller's enabling logic is refreshed
            ' after every attempt.
            If Not IsNothing(_doEnabling) Then _doEnabling.Invoke()
            SplitButtonViewModelSelectLocation.UpdateMainSplitButton(browseOption)

        Catch ex As Exception
            Logger.LogError(Err.Description, ex)
        End Try
    End Sub

    Public Async Function RunTrySyncFolderAsync(ByVal folderInformation As SharePointLinkedFolderInformation) As Task
        ' Named entry point for Task.Run in AddFolder; it forwards the folder to the download
        ' manager's sync.
        Await _InsertShapesDownloadManager.TrySyncFolderAsync(folderInformation)
    End Function

    ''' <summary>
    ''' Wraps the oDMVBLib.iFile.PromptForLocalFolderFullName call to make the InsertShapesDownloadManager easier to test
    ''' </summary>
    Public Overridable Function PromptForLocalFolderFullName(ByVal startDir As String) As String
        Return oDMVBLib.iFile.PromptForLocalFolderFullName(Me, startDir, "BelreVo -- Choose Folder", "Please select a folder:")
    End Function

    ''' <summary>
    ''' Wraps the oDMVBLib.iFile.PromptForCloudFolderDriveItem call to make the InsertShapesDownloadManager easier to test
    ''' </summary>
    Public Overridable Function PromptForCloudFolderDriveItem(ByVal handler As IntPtr, ByVal defaultFilePath As String) As PickedDriveItem
        Return oDMVBLib.iFile.PromptForCloudFolderDriveItem(handler, defaultFilePath)
    End Function

    ''' <summary>
    ''' Wraps the oDMVBLib.iFile.UseUNCs call to make the InsertShapesDownloadManager easier to test
    ''' </summary>
    Public Overridable Function UseUNCs(ByVal path As String) As String
        Return oDMVBLib.iFile.UseUNCs(path)
    End Function

    ''' <summary>
    ''' Gets the root path by the given browse option
    ''' </summary>
    Public Overridable Function GetRootPathByBrowseOption(ByVal browseOption As BrowseOption, Optional ByVal rootPath As String = Nothing) As String
        ' A Nothing argument falls back to the configured server root path.
        If rootPath Is Nothing Then
            rootPath = oDMVBLib.iFileLocations.PresLinkServerRootPath
        End If
        Select Case browseOption
            Case BrowseOption.SharePointOnline
                ' A URL root serves SharePoint browsing and a plain path serves local browsing; in
                ' the other two cases SharePoint gets an empty start and local falls back to
                ' DefaultRootDir.
                Return If(DMUtilities.Win.PathIsURL(rootPath), rootPath, String.Empty)
            Case BrowseOption.LocalDrive
                Return If(DMUtilities.Win.PathIsURL(rootPath), oDMVBLib.iFile.DefaultRootDir, rootPath)
            Case Else
                Return String.Empty

        End Select
    End Function

    ''' <summary>
    ''' Gets the top level parent of the given node
    ''' </summary>
    Public Overridable Function GetTopLevelParent(ByVal node As Windows.Forms.TreeNode) As Windows.Forms.TreeNode
        ' Walks Parent links to the root; a Nothing node makes the loop throw, which is logged and
        ' Nothing is returned.
        Dim topLevelParent As Windows.Forms.TreeNode = Nothing
        Try
            topLevelParent = node
            While (topLevelParent.Parent IsNot Nothing)
                topLevelParent = topLevelParent.Parent
            End While
        Catch ex As Exception
            Logger.LogError(Err.Description)
        End Try
        Return topLevelParent
    End Function

    ''' <summary>
    ''' Adds the folder node to the tree view
    ''' </summary>
    Public Overridable Sub AddNodeWithToolTip(ByVal node As Windows.Forms.TreeNode, ByVal path As String)
        If IsNothing(node) Then Exit Sub
        Try
            ' The full path is the node key (Name) and only the displayed Text is shortened.
            Dim newNode As Windows.Forms.TreeNode = node.Nodes.Add(path, path.ShortenTextFormatting(MAX_PATH_LENGTH), IMAGE_INDEX, IMAGE_INDEX)
            'If the text is the same as the path, the name has not been shortened
            'If text == name, it will be null => tooltip does not appear
            If newNode.Text <> newNode.Name Then
                newNode.ToolTipText = newNode.Name
            End If
        Catch ex As Exception
            Logger.LogError(Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a document whose only element is FilePath holding the given path, replacing any
    ''' existing ImageFilePath.xml in the active category's folder.
    ''' </summary>
    Public Overridable Sub GenerateXmlImageFileForLocalPath(ByVal path As String, ByRef selectedNode As Windows.Forms.TreeNode)
        Try
            Dim xmlImagePath As String = GetImageXmlPathForActiveCategory(selectedNode)
            Dim filePathElement = New XElement("FilePath")
            filePathElement.SetValue(path)
            Dim doc = New XDocument
            doc.Add(filePathElement)
            ' If the XML path lookup failed and returned Nothing, Save throws here and the error
            ' is only logged.
            doc.Save(xmlImagePath)

        Catch ex As Exception
            Logger.LogError(Err.Description)
        End Try
    End Sub

    Public Overridable Sub GenerateXmlImageFileForSharePointPath(ByVal folderInfo As SharePointLinkedFolderInformation)
        Try
            ' The folder information supplies both the XML content and its own target path.
            folderInfo.ToXmlFile(folderInfo.GetImageFilePathXmlPath())
        Catch ex As Exception
            Logger.LogError(Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' On error the failure is logged and the function falls through, returning Nothing.
    ''' </summary>
    Private Function GetImageXmlPathForActiveCategory(ByRef selectedNode As Windows.Forms.TreeNode) As String
        Try
            'Get the image path of the ImageFilePath.xml file in the category folder of the currently selected folder
            Return Path.Combine(Path.Combine(FolderCategories(),
                                             mPPTDLL.UnfriendlyFolderName(ActiveCategory(selectedNode))), "ImageFilePath.xml")
        Catch ex As Exception
            Logger.LogError(Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' True when the node's Name is an existing file or an existing directory.
    ''' </summary>
    Public Function FileNodeOrPathSelected(ByVal categoryNode As Windows.Forms.TreeNode) As Boolean
        Return FileNodeSelected(categoryNode) OrElse IsPathSelected(categoryNode)
    End Function

    ''' <summary>
    ''' File nodes keep the file's full path in Name: True for a node whose Name is a file.
    ''' </summary>
    Public Function FileNodeSelected(ByVal categoryNode As Windows.Forms.TreeNode) As Boolean
        Return categoryNode IsNot Nothing AndAlso File.Exists(categoryNode.Name)
    End Function

    ''' <summary>Whether the category's folder already holds a file of that name.</summary>
    Private Shared Function PPTFileExists(ByVal vCategoryPath As String, ByVal vFileName As String) As Boolean
        Return File.Exists(Path.Combine(vCategoryPath, vFileName))
    End Function

    Public Function IsPathSelected(ByVal categoryNode As Windows.Forms.TreeNode) As Boolean
        Dim sTemp As Boolean = False
        Try
            ' Directory check goes through the injected service; sTemp never changes, so every
            ' path other than an existing directory returns False, including errors.
            If categoryNode IsNot Nothing AndAlso _directoryService.Exists(categoryNode.Name) Then Return True
        Catch ex As Exception
            Logger.LogError(Err.Description)
        End Try
        Return sTemp
    End Function

    Public Function IsCategorySpecial(ByVal node As Windows.Forms.TreeNode) As Boolean
        Dim FolderName As String = mPPTDLL.UnfriendlyFolderName(ActiveCategory(node))
        Return mPPTDLL.IsSpecialCategory(FolderName)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Null-conditional calls dispose whichever split-button view models are set.
        _splitButtonViewModelSelectLocation?.Dispose()
        _splitButtonViewModelAddFiles?.Dispose()
    End Sub

    ''' <summary>
    ''' Starts the queued SharePoint downloads; each tuple is (download URL, local target path).
    ''' </summary>
    Private Sub DownloadSharePointFiles(ByVal targetUrls As List(Of (String, String)))
        Try
            ' Progress(Of T) posts each report to the context captured here, so ShowProgress runs
            ' on the creating thread when one exists.
            Dim progress As IProgress(Of (Double, String)) = New Progress(Of (Double, String))(AddressOf ShowProgress)
            ' The returned task is not awaited, so this try only catches errors raised while
            ' starting the download.
            _downloadService.DownloadSharePointFilesAsync(targetUrls, progress, Nothing)

        Catch ex As Exception
            Logger.LogError(Err.Description, ex)
        End Try
    End Sub

    Private Shared Sub ShowProgress(progressData As (Double, String))
        ' Each report logs the percentage followed by the item's name in quotes.
        Logger.LogInfo($"{progressData.Item1}%: '{progressData.Item2}' downloaded.")
    End Sub

End Class
End Namespace
