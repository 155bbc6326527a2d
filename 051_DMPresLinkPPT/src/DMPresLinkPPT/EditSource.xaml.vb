Imports System.Windows.Controls
Imports System.Windows.Input
Imports BrataRex
Imports DMDMSLib
Imports DMLinkLib.BrowseFiles
Imports EvtaTra.Utilities
Imports DMVBLibB


Namespace DMPresLinkPPT

Partial Public Class EditSource
    Inherits BrataRex.HorizontalResizableOnlyCompatibleWindow

    Private ReadOnly _viewModel As BrowseFilesViewModel

#Region "Constructor and Startup Procedures"

    Public Sub New(parentHWnd As IntPtr)
        MyBase.New(parentHWnd)

        ' This call is required by the designer.
        InitializeComponent()
        Name = "EditSource_form"

        ' The commands must exist before the view model, which takes them in its constructor.
        ' DataContext is set after the view model is built so the browse button bindings find it.
        Dim sharePointButtonCommand As ICommand = New DMUtilities.RelayCommand(AddressOf BrowseSharePointOnline, Nothing)
        Dim localDriveButtonCommand As ICommand = New DMUtilities.RelayCommand(AddressOf BrowseLocalDrive, Nothing)
        _viewModel = New BrowseFilesViewModel(sharePointButtonCommand, localDriveButtonCommand, DMLinkLib.LinkHealing.SharePointOnlineSettings.Instance.IsBelreVoSharePointOnlineEnabled())
        DataContext = _viewModel

        'Initialize MyBase.Caption to "Form" prior to resetting it.
        MyBase.Caption = MyBase.Caption

        MonitorRootContainerSizeChange()
    End Sub

    Private Sub BrowseSharePointOnline()
        UpdateSource(BrowseOption.SharePointOnline)
    End Sub

    Private Sub BrowseLocalDrive()
        UpdateSource(BrowseOption.LocalDrive)
    End Sub

#End Region

#Region "Class Level Variables"
    Private _events As Boolean


    Public LinkItems As DMVBLibB.iCollection
    Public SourceFiles As DMVBLibB.iSrcFiles
    Private _listedFiles As DMVBLibB.iSrcFiles
    Private _XLConnProb As Boolean

    'Shape, Slide, and Detail level control values for
    'onframe controls prior to slide selection
    Private _prevActiveShape As Microsoft.Office.Interop.PowerPoint.Shape
    Private _prevActiveSlide As Microsoft.Office.Interop.PowerPoint.Slide
    Private _prevEnableSrcType As Boolean
    Private _prevEnableFile As Boolean


    Private _prevEnablePrimary As Boolean
    Private _prevEnableDetail As Boolean
    Private _prevEnableDest As Boolean


    'Class version of BOOL_IMPORT_BY_NAME
    '(primarily does access to reg once per session)
    Private _importByName As Boolean

#End Region

#Region "Used-to-be Controls"

    Private Const ViewCaption As String = "_View Source"
    Private Const ReturnCaption As String = "_Return"

#End Region

    Private _origFileName As String
    Private _origPath As String
    Private _mode As DMVBLibB.mConst.EditSourceWindowMode

    Public Sub BuildDMSrcTypeList()
        'populates the source file type control with
        '(1) appropriate DM source types,
        '(2) with PPT-Open/closed only for non-SourcePoint customers

        Try
            Dim dmSrcTypeList As New List(Of SourceTypeItem) From
                {
                    New SourceTypeItem(oDMVBLib.iConst2.dmSrcFileTypeUnchanged),
                    New SourceTypeItem(oDMVBLib.iConst2.dmSrcFileTypeXLRanges),
                    New SourceTypeItem(oDMVBLib.iConst2.dmSrcFileTypeXLCharts),
                    New SourceTypeItem(oDMVBLib.iConst2.dmSrcFileTypeXLGroups)
                }

            Try
                ' The PowerPoint source type is offered only when HideLinkedSlides is False. If
                ' that check throws, the error is logged, the item is left out and the Excel list
                ' is still assigned.
                If Not HideLinkedSlides() Then
                    dmSrcTypeList.Add(New SourceTypeItem(oDMVBLib.iConst2.dmSrcFileTypePPTOpen))
                End If
            Catch ex As Exception
                Logger.LogError(ex)
            End Try

            ' SelectedValuePath must stay "FileType". Code elsewhere reads SelectedValue as a
            ' source type code.
            QAcmbSrcType.ItemsSource = dmSrcTypeList
            QAcmbSrcType.DisplayMemberPath = "DisplayName"
            QAcmbSrcType.SelectedValuePath = "FileType"
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Function IsFileCurrentlyLinked(fullName As String) As Boolean
        'compare the selected file name with the linked file name
        'if these two file names don't equal then return FALSE else TRUE

        Try
            Dim ObjSrcLM As Object = LinkItems.Item(1).SrcLM
            Dim v_src_full_name As String = iString.MakeFullName(CStr(ObjSrcLM.FileName), CStr(ObjSrcLM.Path))

            'compare the file names in the array to the FullName
            Return New Uri(fullName.ToLowerInvariant) = New Uri(v_src_full_name.ToLowerInvariant)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

        Return False
    End Function

    Private Function GetSelectedFileType(index As Integer) As Integer
        'translates the index of the selected item to the corresponding file type
        Select Case index
            Case 0
                Return oDMVBLib.iConst2.dmSrcFileTypeUnchanged
            Case 1
                Return oDMVBLib.iConst2.dmSrcFileTypeXLRanges
            Case 2
                Return oDMVBLib.iConst2.dmSrcFileTypeXLCharts
            Case 3
                Return oDMVBLib.iConst2.dmSrcFileTypePPTOpen
            Case 4
                Return oDMVBLib.iConst2.dmSrcFileTypePPTStd
            Case 5
                Return oDMVBLib.iConst2.dmSrcFileTypeXLGroups
            Case 9
                Return oDMVBLib.iConst2.dmSrcFileTypeHTML
            Case Else
                Throw New ArgumentOutOfRangeException(paramName:="index", "Index is out of range of expected values.")
        End Select
    End Function

    Private Sub UpdateSourceTypeField()
        'updates the control value of the source type combobox when possible
        QAcmbSrcType.SelectedValue = CalcSrcTypeIdx()
    End Sub

    Private Function GetNewSourceFile(docId As String, newDirectoryPath As String, newFileName As String, newFileExtension As String, ByRef popUpMessage As String) As DMVBLibB.iSrcFile
        'retrieves a source file object based on the currently selected file extension; will return nothing if unsucessful
        Dim newSourceFile As New DMVBLibB.iSrcFile()
        Dim pptPresentation As Microsoft.Office.Interop.PowerPoint.Presentation
        Dim locateResult As Object
        Dim newFileOpenedReadOnly As Object
        Dim wrongPathFound As Object
        Dim srcDescription As Object

        ' Matching ignores case, and the extension must include its leading dot.
        Select Case UCase(newFileExtension)
            Case ".PPT", ".POT", ".PPTX", ".PPTM"
                'Open PowerPoint Source
                pptPresentation = HostApp.ActivePresentation
                Dim pptPres As DMPPTLib.iPres = oDMPPTLib.iPres
                Dim pptSourceFile As Microsoft.Office.Interop.PowerPoint.Presentation = pptPres.GetPres(newFileName, newDirectoryPath, New OpenDocumentOptions(False, Nothing), newFileOpenedReadOnly, wrongPathFound)

                If Not pptSourceFile Is Nothing Then
                    locateResult = oDMVBLib.iConst2.dmLocateOK
                End If

                ' A wrong-path result replaces the OK code set just above, so a presentation that
                ' opened but was found at another path still counts as a failure.
                If wrongPathFound Then
                    locateResult = oDMVBLib.iConst2.dmLocateFoundWrongPath
                Else
                    'proceed to populate file info and further down populate remainder of file information
                    newSourceFile.AppType = oDMVBLib.iConst2.dmSrcAppTypePPTOpen
                End If

            Case ".XLS", ".XLT", ".XLSB", ".XLSM", ".XLSX", ".XLTX"
                'Open Excel source file
                Dim progressBar As ProgressBarWindow = Nothing
                ' If the progress bar fails to open, this is only logged and the bar stays
                ' Nothing, so the ?. calls skip it. Finally disposes the bar whether or not the
                ' locate call succeeds.
                Try
                    Try
                        progressBar = New ProgressBarWindow(CType(HostApp.HWND, IntPtr), dmPlainCaption(), 10, False, False, False)
                        progressBar.Update("Accessing File Information...", 25)
                    Catch progressBarException As Exception
                        Logger.LogWarning($"EditSource failed creating Progress Bar with exception: {progressBarException}")
                    End Try
                    ' LocateSourceFileA fills locateResult, newFileOpenedReadOnly and
                    ' srcDescription through its ByRef arguments. The checks below rely on those
                    ' values.
                    mXLA.LocateSourceFileA(newFileName, newDirectoryPath, docId, locateResult, newFileOpenedReadOnly, "", srcDescription)

                    progressBar?.Hide()
                Catch locateException As Exception
                    Logger.LogError(locateException)
                    popUpMessage = "Unable to access the file '" & newFileName & "'."
                    Return Nothing
                Finally
                    progressBar?.Dispose()
                    progressBar = Nothing
                End Try

                ' This case is handled here with its own message and exits before the general
                ' locateResult check below.
                If locateResult = oDMVBLib.iConst2.dmLocateFoundWrongPath Then
                    popUpMessage = "A file with the name '" & newFileName & "' is already open in Excel. You can not open two documents with the same name."
                    Return Nothing
                Else
                    newSourceFile.AppType = oDMVBLib.iConst2.dmSrcAppTypeXL
                End If
            Case Else
                'Unhandled condition or invalid file selection
                popUpMessage = "Invalid file type selected."
                Return Nothing
        End Select

        ' Any positive locate code is a failure: the message is built from it and no source file
        ' is returned.
        If locateResult > 0 Then
            popUpMessage = mPL.LocateResultMsg(locateResult,
                                               mPL.AppType(QAcmbSrcType.SelectedValue),
                                               False,
                                               newFileName,
                                               newDirectoryPath,
                                               False,
                                               "",
                                               -1,
                                               False,
                                               False,
                                               False,
                                               "",
                                               False) & "."
            Return Nothing
        ElseIf Not newFileOpenedReadOnly Then
            Return Nothing
        Else
            If newSourceFile.AppType = oDMVBLib.iConst2.dmSrcAppTypePPTOpen Then
                ' Opening the source presentation can bring its window to the front. This brings
                ' back the presentation that was active before it was opened.
                pptPresentation.Windows(1).Activate()
            End If

            newSourceFile.FileUID = docId
            newSourceFile.FileName = newFileName
            newSourceFile.Description = srcDescription
            newSourceFile.PathActive = newDirectoryPath
            newSourceFile.PathLocal = newDirectoryPath
            newSourceFile.PathNet = newDirectoryPath
            Return newSourceFile
        End If
    End Function

    ''' <summary>
    ''' Prompts the user to open a source file tied to one of the files in LinkItems (Referred to as the variable "blah" below).
    ''' The method must be called in the context of the fileInTree node (if this file is embedded or linked to the DM server)
    ''' or within the context of the SourcePoint File that "blah" was originally linked to (Before the SP file was detached and shared as a vanilla PPT file).
    ''' </summary>
    ''' <param name="browseDialogType"></param>
    ''' <param name="directoryPath"></param>
    ''' <param name="browseFilters"></param>
    ''' <param name="docId"></param>
    ''' <returns>The resulting item may be Nullable if no item is selected.</returns>
    Private Function PromptForNewSourceFileFullPath(browseDialogType As DMLinkLib.BrowseFiles.BrowseOption, directoryPath As String, browseFilters As (filters As String, extension As String), Optional ByRef docId As String = Nothing) As String
        If browseDialogType = DMLinkLib.BrowseFiles.BrowseOption.LocalDrive Then
            ' The previous directory is reused only when the last browse was also local. Otherwise
            ' the dialog starts at C:\.
            If _viewModel.PreviousBrowseOption = DMLinkLib.BrowseFiles.BrowseOption.LocalDrive Then
                'PMO 5468 -- NoAccessRights(), not HasWriteInRights()
                'makes more sense to me (so assume had previous bug in HasWriteInRights code, which has been corrected)
                Dim v_no_write_access_flag As Boolean
                If oDMVBLib.iFile.NoAccessRights(directoryPath, "", v_no_write_access_flag) Then directoryPath = ""
                If v_no_write_access_flag Then directoryPath = ""
                Return iFile.UseUNCs(iFile.GetOpenFileFullName("", directoryPath, browseFilters.filters, browseFilters.extension, "BelreVo -- Choose File", True))
            Else
                Return iFile.UseUNCs(iFile.GetOpenFileFullName("", "C:\", browseFilters.filters, browseFilters.extension, "BelreVo -- Choose File", True))
            End If
        Else
            'in order to make this new files are supported requires support from the DM web dialog, which is not built-in WPF.
            Dim foundFiles As IEnumerable(Of String) = iFile.GetOpenFilesFullNameForCloud(HWnd, If(_viewModel.PreviousBrowseOption = DMLinkLib.BrowseFiles.BrowseOption.SharePointOnline, directoryPath, ""), ".xls,.xlt,.xlsm,.xlsb,.xlsx,.xlst", False)
            ' FirstOrDefault returns Nothing when no file is picked. For cloud files the returned
            ' value and docId are the same string.
            docId = foundFiles.FirstOrDefault()
            Return docId
        End If
    End Function

    Private Function TryGetBrowseFilters(ByRef filtersInfo As (filters As String, extension As String)) As Boolean
        'determines if the user may browse for a file given its file type; may show an invalid application operation messagebox
        Dim extension As String
        Dim filters As String

        ' The cast works because SelectedValuePath is FileType, so SelectedValue holds a type
        ' code, not an index.
        Select Case CInt(QAcmbSrcType.SelectedValue)
            Case oDMVBLib.iConst2.dmSrcFileTypePPTOpen
                'Locate currently open PowerPoint doc
                filters = oDMVBLib.iConst.dmFilterPPT
                extension = ".ppt"
            Case oDMVBLib.iConst2.dmSrcFileTypeXLCharts, oDMVBLib.iConst2.dmSrcFileTypeXLRanges, oDMVBLib.iConst2.dmSrcFileTypeXLGroups
                Try
                    'Locate currently open Excel books
                    Using excelStatus As New ExcelStatus()
                        ' When Excel cannot be linked to, the user is told and no browse filters
                        ' are returned.
                        If Not excelStatus.CanLinkToExcel Then
                            iScreen.DMMsgBox("", mPL.LocateResultMsg(oDMVBLib.iConst2.dmLocateSrcAppNA,
                                                                      oDMVBLib.iConst2.dmSrcAppTypeXL,
                                                                      True,
                                                                      "",
                                                                      "",
                                                                      False,
                                                                      "",
                                                                      -1,
                                                                      False,
                                                                      False,
                                                                      False,
                                                                      "",
                                                                      False) & ".", vbExclamation, dmPlainCaption(), Nothing, 0)
                            filtersInfo = Nothing
                            Return False
                        End If
                    End Using
                Catch ex As Exception
                    Logger.LogError(ex)
                    filtersInfo = Nothing
                    Return False
                End Try
                filters = iVBLibConst.dmFilterXL()
                extension = ".xls"
            ' The unchanged type sets no extension, so the returned tuple has extension Nothing.
            Case oDMVBLib.iConst2.dmSrcFileTypeUnchanged
                filters = oDMVBLib.iConst.dmFilterAll
            ' Types not listed here return False without showing a message, unlike the Excel check
            ' above.
            Case Else
                'Unhandled condition; do not escalate to caller
                filtersInfo = Nothing
                Return False
        End Select

        filtersInfo = (filters:=filters, extension:=extension)
        Return True
    End Function

    Private Sub UpdateLinkedItemsProgressBar(progressBar As ProgressBarWindow, linkedItemsIndex As Integer)
        'Progress Value = m_LinkItems.Count to 100% with each update Progress_Bar.Update
        progressBar.Update("Updating Linked Items...", (linkedItemsIndex / LinkItems.Count()) * 100)
    End Sub

#Region "Loading and handlers"

    ' The source file the user browsed to (UpdateSource), which OK links the items to; Nothing
    ' keeps their own.
    Private _newSourceFile As DMVBLibB.iSrcFile

    ''' <summary>
    ''' Shows the source of vLinkItems (the items the Linked Items Wizard's Edit chose, of one
    ''' file): its type, file, path and, for one item, its anchor address.
    ''' </summary>
    Public Sub Init(vLinkItems As DMVBLibB.iCollection, vSourceFiles As DMVBLibB.iSrcFiles, Optional vMode As DMVBLibB.mConst.EditSourceWindowMode = DMVBLibB.mConst.EditSourceWindowMode.Import)
        _events = False
        LinkItems = vLinkItems
        SourceFiles = vSourceFiles
        _mode = vMode
        Dim srcLM As DMVBLibB.iSrcLM = LinkItems.Item(1).SrcLM
        _origFileName = srcLM.FileName
        _origPath = srcLM.Path
        BuildDMSrcTypeList()
        UpdateSourceTypeField()
        QAcmbFile.AddItem(iString.MakeFullName(_origFileName, _origPath))
        QAcmbFile.ListIndex = 0
        QAtxtPath.Text = _origPath
        QAtxtAddr.Text = If(LinkItems.Count() = 1, srcLM.AddrActual, "")
        QAtxtAddr.IsEnabled = LinkItems.Count() = 1
        QAbtnView.Content = ViewCaption
        _events = True
    End Sub

    ''' <summary>
    ''' The linked items' source type where they share one, else "unchanged".
    ''' </summary>
    Private Function CalcSrcTypeIdx() As Integer
        Dim types = LinkItems.Cast(Of cLinkItem).Select(Function(item) CInt(item.SrcLM.FileType)).Distinct().ToList()
        Return If(types.Count = 1, types(0), oDMVBLib.iConst2.dmSrcFileTypeUnchanged)
    End Function

    ''' <summary>
    ''' Browses (SharePoint Online or this device) for the items' new source file and shows it;
    ''' OK links the items to it.
    ''' </summary>
    Private Sub UpdateSource(browseOption As BrowseOption)
        Try
            Dim browseFilters As (filters As String, extension As String)
            If Not TryGetBrowseFilters(browseFilters) Then Exit Sub
            Dim docId As String = Nothing
            Dim fullName As String = PromptForNewSourceFileFullPath(browseOption, QAtxtPath.Text, browseFilters, docId)
            _viewModel.UpdateMainSplitButton(browseOption)
            If String.IsNullOrEmpty(fullName) OrElse IsFileCurrentlyLinked(fullName) Then Exit Sub
            Dim popUpMessage As String = ""
            Dim newSourceFile As DMVBLibB.iSrcFile = GetNewSourceFile(docId, IO.Path.GetDirectoryName(fullName), IO.Path.GetFileName(fullName), IO.Path.GetExtension(fullName), popUpMessage)
            If newSourceFile Is Nothing Then
                If Not String.IsNullOrEmpty(popUpMessage) Then iScreen.DMMsgBox("", popUpMessage, vbExclamation, dmPlainCaption(), Nothing, 0)
                Exit Sub
            End If
            _newSourceFile = newSourceFile
            QAcmbFile.AddItem(fullName)
            QAcmbFile.ListIndex = QAcmbFile.ListCount - 1
            QAtxtPath.Text = newSourceFile.PathActive
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' View Source opens the source for editing (its workbook writable, the range selected);
    ''' Return brings the presentation back.
    ''' </summary>
    Private Sub QAbtnView_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles QAbtnView.Click
        Try
            If CStr(QAbtnView.Content) <> ViewCaption Then
                ReturnToPresentation()
                Exit Sub
            End If
            Dim srcLM As DMVBLibB.iSrcLM = LinkItems.Item(1).SrcLM
            Dim result As Integer = mPPTDLL.ShowSourceForEdit(srcLM)
            If result <> oDMVBLib.iConst2.dmLocateOK Then
                iScreen.DMMsgBox("", mPL.LocateResultMsg(result, mPL.AppType(srcLM.FileType), True, srcLM.FileName) & ".", vbExclamation, dmPlainCaption(), Nothing, 0)
                Exit Sub
            End If
            QAbtnView.Content = ReturnCaption
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Sub ReturnToPresentation()
        HostApp.ActivePresentation.Windows(1).Activate()
        QAbtnView.Content = ViewCaption
    End Sub

    ''' <summary>
    ''' Links the items to the source shown (the file browsed to; for one item, the anchor address
    ''' typed, which replaces its range name) and updates them from it.
    ''' </summary>
    Private Sub QAbtnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles QAbtnOK.Click
        Try
            For Each item As cLinkItem In LinkItems
                If _newSourceFile IsNot Nothing Then
                    item.SrcLM.FileName = _newSourceFile.FileName
                    item.SrcLM.Path = _newSourceFile.PathActive
                    item.SrcLM.FileUID = _newSourceFile.FileUID
                End If
                If LinkItems.Count() = 1 AndAlso Not String.IsNullOrEmpty(QAtxtAddr.Text) AndAlso QAtxtAddr.Text <> item.SrcLM.AddrActual Then
                    item.SrcLM.AddrActual = QAtxtAddr.Text
                    item.SrcLM.AddrAdjusted = ""
                    item.SrcLM.NameConcat = ""
                End If
            Next
            mPPTDLL.UpdateLinkItems(LinkItems, DBNull.Value, False, False, False, Nothing, True)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        Close()
    End Sub

    Private Sub QAbtnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles QAbtnCancel.Click
        Close()
    End Sub

    ''' <summary>
    ''' A source still in view gives way to the presentation when the window closes.
    ''' </summary>
    Private Sub EditSource_Closed(sender As Object, e As EventArgs)
        Try
            If CStr(QAbtnView.Content) = ReturnCaption Then ReturnToPresentation()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Returns the XAML root grid LayoutRoot as this window's root container.
    ''' </summary>
    Protected Overrides Function RootContainer() As Panel
        Return LayoutRoot
    End Function

End Class

End Namespace
