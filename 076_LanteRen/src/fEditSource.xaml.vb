' Provides the window for picking a new source file for linked items and for refreshing those
' items. The constructor builds a BrowseFilesViewModel with two relay commands and makes it the
' DataContext, so the SharePoint Online and local-drive browse actions both go through
' UpdateSource with their BrowseOption. TryGetBrowseFilters picks file filters from the selected
' source type in QAcmbSrcType, and PromptForNewSourceFileFullPath uses them to ask for a path.
' GetNewSourceFile then locates that file through the PowerPoint or Excel helpers and turns it
' into an iSrcFile. UpdateLinkedItemsWithProgressMeter runs UpdateLinkedItems inside a progress
' meter that is always completed.
Imports System.Windows.Input
Imports System.Windows.Controls
Imports BrataRex
Imports DMLinkLib.BrowseFiles
Imports DMLinkLib.LinkHealing
Imports DMUtilities
Imports DMVBLibB
Imports EvtaTra.Utilities
Imports BelreVo.Utilities.OfficeProgressMeter
Imports Microsoft.Office.Interop

Partial Public Class fEditSource : Inherits HorizontalResizableOnlyCompatibleWindow

    ''' <summary>
    ''' Created once in the constructor and used both as DataContext and as the record of the
    ''' previous browse option that PromptForNewSourceFileFullPath reads.
    ''' </summary>
    Private ReadOnly _viewModel As BrowseFilesViewModel

    Private _events As Boolean

    Public LinkObjects As iCollection
    Public SourceFiles As iSrcFiles


    Private _listedFiles As iSrcFiles
    Private _XLConnProb As Boolean

    Private _hasOldDMSVers As Boolean
    Private _importByName As Boolean

    Private Const DestTypeWordTable As String = "Word Table"
    Private Const DestTypeTabbedTable As String = "Tabbed Table"
    Private Const DestTypeText As String = "Text"

    Private _origFileName As String
    Private _origPath As String

    Private _mode As DMVBLibB.mConst.EditSourceWindowMode

    Public Sub New(parentHWnd As IntPtr)
        MyBase.New(parentHWnd)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim browseSharePointOnlineCommand As ICommand = New RelayCommand(AddressOf BrowseSharePointOnline, Nothing)
        Dim browseLocalDriveCommand As ICommand = New RelayCommand(AddressOf BrowseLocalDrive, Nothing)
        ' Besides the two commands, the view model is told whether SharePoint Online browsing is
        ' enabled, as reported by SharePointOnlineSettings.
        _viewModel = New BrowseFilesViewModel(browseSharePointOnlineCommand, browseLocalDriveCommand, SharePointOnlineSettings.Instance.IsBelreVoSharePointOnlineEnabled())
        DataContext = _viewModel
        ' Runs after InitializeComponent, which creates LayoutRoot, the panel that RootContainer
        ' returns.
        MonitorRootContainerSizeChange()
    End Sub

    Private Sub BrowseSharePointOnline()
        UpdateSource(BrowseOption.SharePointOnline)
    End Sub

    Private Sub BrowseLocalDrive()
        UpdateSource(BrowseOption.LocalDrive)
    End Sub

    ''' <summary>
    ''' Returns a filled iSrcFile when the file is found, or Nothing; on most failures popUpMessage
    ''' holds text for the user, but a locate that reports no retry code and no retrieval returns
    ''' Nothing without setting it.
    ''' </summary>
    Private Function GetNewSourceFile(docId As String, newDirectoryPath As String, newFileName As String, newFileExtension As String, ByRef popUpMessage As String) As iSrcFile
        Dim sRetrieved As Boolean
        Dim lRetry As Long
        Dim sDesc As String
        Dim sNewSrcFile As iSrcFile
        Dim oPB As ProgressBarWindow
        sNewSrcFile = New iSrcFile
        Try
            Try
                ' If creating the progress bar fails, the error is only logged and the lookup goes
                ' on without a bar, which is why every later use checks oPB for Nothing.
                oPB = New ProgressBarWindow(mDOM.WordHWnd(), DMVBLibB.mConst.dmPlainCaption, 10, False, False, False)
                oPB.Update("Accessing File Information...", 25)
            Catch ex As Exception
                Logger.LogWarning(String.Format("EditSource failed creating Progress Bar with exception: {0}", ex))
            End Try
            ' UCase makes the extension match case-insensitive, so ".xlsx" becomes ".XLSX" and
            ' takes the Excel branch. Any other extension returns Nothing at once, and the Finally
            ' block still disposes the bar.
            Select Case UCase(newFileExtension)
                Case ".PPT", ".POT", ".PPTX", ".PPTM"
                    ' lRetry, sRetrieved and sDesc are read after this call as the outcome of the
                    ' locate, so both branches must pass them through.
                    mPPA.LocateSourceFile(newFileName, newDirectoryPath, docId, lRetry, sRetrieved, Nothing, sDesc, Nothing)
                    sNewSrcFile.AppType = mDOM.oDMVBLib.iConst2.dmSrcAppTypePPTOpen
                Case ".XLS", ".XLT", ".XLSB", ".XLSM", ".XLSX", ".XLTX"
                    mXLA.LocateSourceFileA(newFileName, newDirectoryPath, docId, lRetry, sRetrieved, sDesc, Nothing)
                    sNewSrcFile.AppType = mDOM.oDMVBLib.iConst2.dmSrcAppTypeXL
                Case Else
                    popUpMessage = "Invalid file type selected."
                    Return Nothing
            End Select
            If oPB IsNot Nothing Then oPB.Hide()
        Catch ex As Exception
            Logger.LogWarning(String.Format("EditSource failed accessing file information with exception: {0}", ex))
            popUpMessage = "Unable to access information for the file '" & newFileName & "'."
            Return Nothing
        Finally
            If oPB IsNot Nothing Then oPB.Dispose()
            oPB = Nothing
        End Try
        ' A positive lRetry means the locate failed. The wrong-path code gets its own
        ' duplicate-name message, and every other code is turned into text by mPL.LocateResultMsg
        ' for the currently selected source type.
        If lRetry > 0 Then
            If lRetry = mDOM.oDMVBLib.iConst2.dmLocateFoundWrongPath Then
                popUpMessage = "A file with the name '" & newFileName & "' is already open. You cannot open two documents with the same name."
                Return Nothing
            Else
                popUpMessage = mPL.LocateResultMsg(CInt(lRetry), mPL.AppType(QAcmbSrcType.ListIndex), False, newFileName, newDirectoryPath, False, "", False, False, False, "", False, False) & "."
                Return Nothing
            End If
        ElseIf sRetrieved = False Then
            Return Nothing
        End If
        ' The chosen directory is stored as the active, local and network path alike, and docId
        ' becomes the file UID.
        sNewSrcFile.FileUID = docId
        sNewSrcFile.FileName = newFileName
        sNewSrcFile.Description = sDesc
        sNewSrcFile.PathActive = newDirectoryPath
        sNewSrcFile.PathLocal = newDirectoryPath
        sNewSrcFile.PathNet = newDirectoryPath
        Return sNewSrcFile
    End Function

    ''' <summary>
    ''' Returns the chosen full path, or Nothing. For a local browse, the last directory is reused
    ''' only if the previous browse was also local and the access check passes; otherwise the dialog
    ''' starts at C:\. For SharePoint Online, the cloud picker offers only Excel extensions and the
    ''' first pick is taken. For SharePoint, docId is overwritten with that path; for a local browse
    ''' it is left unchanged.
    ''' </summary>
    Private Function PromptForNewSourceFileFullPath(browseDialogType As BrowseOption, directoryPath As String, browseFilters As (filter As String, filterNoBackSlash As String), ByRef docId As String) As String
        PromptForNewSourceFileFullPath = Nothing
        Dim noAccessRights As Boolean

        If browseDialogType = BrowseOption.LocalDrive Then
            If _viewModel.PreviousBrowseOption = BrowseOption.LocalDrive Then
                ' The directory is cleared if the access check itself returns True or if it sets
                ' noAccessRights, so the dialog falls back to its default folder.
                If mDOM.oDMVBLib.iFile.NoAccessRights(directoryPath, "", noAccessRights) OrElse noAccessRights Then
                    directoryPath = ""
                End If
                PromptForNewSourceFileFullPath = iFile.UseUNCs(iFile.GetOpenFileFullName("", directoryPath, browseFilters.filter, browseFilters.filterNoBackSlash, "Contoso -- Choose File", True))
            Else
                PromptForNewSourceFileFullPath = iFile.UseUNCs(iFile.GetOpenFileFullName("", "C:\", browseFilters.filter, browseFilters.filterNoBackSlash, "Contoso -- Choose File", True))
            End If
        Else ' Share point online
            ' The earlier directory is passed to the cloud picker only when the previous browse
            ' was also SharePoint Online; otherwise an empty start location is used.
            PromptForNewSourceFileFullPath = iFile.GetOpenFilesFullNameForCloud(HWnd, CStr(IIf(_viewModel.PreviousBrowseOption = BrowseOption.SharePointOnline, directoryPath, "")), ".xls,.xlt,.xlsm,.xlsb,.xlsx,.xltx", False).FirstOrDefault()
            docId = PromptForNewSourceFileFullPath ' set doc id to be file full path for sharepoint.
        End If

    End Function

    ''' <summary>
    ''' Returns False, with both filters set to Nothing, when the selected source type has no filter
    ''' or when an Excel type is chosen while Excel is not open. In the Excel case the user is shown
    ''' a message first.
    ''' </summary>
    Private Function TryGetBrowseFilters(ByRef filtersInfo As (filter As String, filterNoBackSlash As String)) As Boolean
        Dim lFilter As String
        Dim lFilterNoBS As String

        If QAcmbSrcType.ListIndex = mDOM.oDMVBLib.iConst2.dmSrcFileTypePPTOpen Then
            lFilter = mDOM.oDMVBLib.iConst.dmFilterPPT
            lFilterNoBS = ".ppt"
        ElseIf QAcmbSrcType.ListIndex = mDOM.oDMVBLib.iConst2.dmSrcFileTypeXLCharts OrElse QAcmbSrcType.ListIndex = mDOM.oDMVBLib.iConst2.dmSrcFileTypeXLRanges Then
            If Not mXLA.IsExcelOpen Then
                ' no reason to proceed
                iScreen.DMMsgBox("", mPL.LocateResultMsg(mDOM.oDMVBLib.iConst2.dmLocateSrcAppNA, mDOM.oDMVBLib.iConst2.dmSrcAppTypeXL, True, "", "", False, "", False, False, False, "", False, False) & ".",
                                                    MsgBoxStyle.Exclamation, DMVBLibB.mConst.dmPlainCaption, Nothing, 0UI)
                filtersInfo = (Nothing, Nothing)
                Return False
            End If

            lFilter = iVBLibConst.dmFilterXL
            lFilterNoBS = ".xls"
        ElseIf QAcmbSrcType.ListIndex = mDOM.oDMVBLib.iConst2.dmSrcFileTypeUnchanged Then
            ' For the unchanged type, lFilterNoBS is never assigned, so the tuple carries the
            ' all-files filter with a Nothing second value.
            lFilter = mDOM.oDMVBLib.iConst.dmFilterAll
        Else
            filtersInfo = (Nothing, Nothing)
            Return False
        End If

        filtersInfo = (lFilter, lFilterNoBS)

        Return True
    End Function

    ''' <summary>
    ''' The ByRef results pass straight through to UpdateLinkedItems, which also receives the meter
    ''' so it can report progress.
    ''' </summary>
    Private Sub UpdateLinkedItemsWithProgressMeter(ByRef rCancelled As Boolean _
                                                   , ByRef rTried As Long _
                                                   , ByRef rLocateResult As Long _
                                                   , ByRef rDestType As Long _
                                                   , vRestoreFullScale As Boolean _
                                                   , vSelFontColor As Long _
                                                   , vBadLinkObjects As iCollection _
                                                   , vBadSrcLMs As iSrcLMs _
                                                   , vOrig As Word.Range _
                                                   , ByRef rOKs As Long)

        Dim oPM As New ProgressMeter
        Try
            oPM.Start(DMVBLibB.mConst.dmPlainCaption, "Refreshing Linked Items", False, CInt(mDOM.WordHWnd()), True)

            UpdateLinkedItems(oPM _
                              , rCancelled _
                              , rTried _
                              , rLocateResult _
                              , rDestType _
                              , vRestoreFullScale _
                              , vSelFontColor _
                              , vBadLinkObjects _
                              , vBadSrcLMs _
                              , vOrig _
                              , rOKs)

        Finally
            ' Inside Finally, so the meter is completed even when UpdateLinkedItems throws, and
            ' the exception still reaches the caller.
            oPM.Complete(False)
        End Try
    End Sub

    ''' <summary>
    ''' Gives the resizable base window the panel it works on, here LayoutRoot from the XAML.
    ''' </summary>
    Protected Overrides Function RootContainer() As Panel
        Return LayoutRoot
    End Function
End Class
