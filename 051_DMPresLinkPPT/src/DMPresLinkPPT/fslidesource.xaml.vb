Imports System.Runtime.InteropServices
Imports DMVBLibB
Imports Microsoft.Office.Interop.Excel
Imports DMPPTLib_NET.mPublicUtilities_NET
Imports DMUtilities_NET
Imports DMPPTLib
Imports DMLinkLib
Imports DMPPTLib_NET.mExternalGlobals
Imports DMXLLibB_NET
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports DMLinkLib.BrowseFiles
Imports DMLinkLib.LinkHealing
Imports BrataRex
Imports DMInterfaces
Namespace DMPresLinkPPT
''' <summary>
''' Form used to edit slide link
''' </summary>
''' <remarks></remarks>
Partial Public Class fPPTSlideSource
    ''' <summary>
    ''' Data context for the browse split button; both commands route to UpdateSource with the
    ''' chosen BrowseOption.
    ''' </summary>
    Private ReadOnly _viewModel As BrowseFilesViewModel
    Public Sub New(vOwnerHandler As IntPtr)
        MyBase.New(vOwnerHandler)

        ' This call is required by the designer.
        InitializeComponent()

        Dim browseSharePointOnlineCommand As ICommand = New DMUtilities.RelayCommand(AddressOf BrowseSharePointOnline, Nothing)
        Dim browseLocalDriveCommand As ICommand = New DMUtilities.RelayCommand(AddressOf BrowseLocalDrive, Nothing)

        _viewModel = New BrowseFilesViewModel(browseSharePointOnlineCommand, browseLocalDriveCommand, SharePointOnlineSettings.Instance.IsBelreVoSharePointOnlineEnabled())
        Me.DataContext = _viewModel

        ' Attached after InitializeComponent, once the combo exists.
        AddHandler QAcmbSrcFile.SelectionChanged, AddressOf QAcmbSrcFile_SelectedIndexChanged
    End Sub
    Private Sub BrowseSharePointOnline()
        UpdateSource(BrowseOption.SharePointOnline)
    End Sub
    Private Sub BrowseLocalDrive()
        UpdateSource(BrowseOption.LocalDrive)
    End Sub

#Region "Global Variables"
    Private gSrcFile As DMVBLibB.iSrcFile 'DM0060
    Private gOpenedFiles As Microsoft.VisualBasic.Collection 'DM0060
    'Events and execution flags
    Private gEvents As Boolean
    'Selected source slide ID
    Private gSrcSlideID As Integer
    Private gPres As Microsoft.Office.Interop.PowerPoint.Presentation
    'List of files and slides
    Private gActiveSlides As Microsoft.VisualBasic.Collection 'DM0060
    Private gSrcFileContents As Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' Prefix marking the entry for the presentation being edited; entries containing it skip
    ''' source-file parsing and are not viewed.
    ''' </summary>
    Private Const c_SelPres As String = "* "
    Private Const c_Separator As String = "//&&\\"
#End Region

    ''' <summary>
    ''' Order matters: the slide list is built with events off, then events go on so
    ''' QAcmbSrcFile_Change, which exits while gEvents is False, can fill the slide combo from the
    ''' chosen source.
    ''' </summary>
    Private Sub FPPTSlideSource_OnLoaded(ByVal sender As Object, ByVal e As RoutedEventArgs)

        PPTSlides_Change()
        gEvents = True
        QAcmbSrcFile_Change()
    End Sub
    ''' <summary>
    ''' Events go off first so no handler runs after close; gPres is released so the window holds no
    ''' reference to the presentation.
    ''' </summary>
    Private Sub FPPTSlideSource_Closed(ByVal sender As Object, ByVal e As EventArgs)
        gEvents = False
        On Error Resume Next
        gPres = Nothing
    End Sub

    ''' <summary>
    ''' gEvents stays off while gActiveSlides is rebuilt; the combo then lists one name per active
    ''' slide, in collection order.
    ''' </summary>
    Private Sub PPTSlides_Change()

        'Don't want this event changing things.
        gEvents = False

        'Refresh the slide list.
        gActiveSlides = New Collection
        GetActivePresentationSlides(gPPT, gPres, gActiveSlides)

        gEvents = True

        RefreshSlideCombo()

    End Sub

    Private Sub RefreshSlideCombo()

        Me.QAcmbSlide.Items.Clear()

        For Each aSlide As ActiveSlide In gActiveSlides
            Me.QAcmbSlide.Items.Add(aSlide.SlideName)

        Next


    End Sub

    ''' <summary>
    ''' Without gSrcFile, lists every source file that holds a link, each once, plus the edited
    ''' presentation marked with c_SelPres; with gSrcFile, lists and selects only that file. Events
    ''' are off while filling.
    ''' </summary>
    Private Sub RefreshSourceCombo(Optional selectSource As String = Nothing)
        'Don't want this event changing things.
        gEvents = False

        Dim srcfile As iSrcFile
        Dim srcSlide As iSrcSlide
        Dim s$, i%
        Dim AdvancedMode As Boolean
        Dim dm0060query As New DM0060AdvancedQuery
        Me.QAcmbSrcFile.Items.Clear()
        If gSrcFile Is Nothing Then
            For Each srcfile In gSrcFiles
                For Each srcSlide In srcfile
                    ' Objects of type gObj that are neither flagged as links nor tagged "link" are
                    ' skipped; IsLink 2 is resolved through gDM0060DataVerifyLink first.
                    For Each srcObj In srcSlide
                        ' do not check slide links if stream name is not link
                        If (srcObj.Datatype = gObj And (srcObj.IsLink <> 1) And (Not (srcObj.Tag = "link"))) Then
                            GoTo nextSrcObj
                        ElseIf srcObj.IsLink = 2 Then
                            srcObj.IsLink = gDM0060DataVerifyLink(srcfile, srcSlide, srcObj)
                        End If
                        ' An empty Path shows only the file name.
                        If srcfile.Path = "" Then ' 12/16/2008 fixed dialog box to search for offline files
                            s$ = DMUtilities.FileSystem.Path.GetFileName(srcfile.FileName) 'get file name only for ppt desktop version
                        Else
                            s$ = srcfile.Path
                        End If
                        i% = InStr(1, Me.QAcmbSrcFile.Items.ToString, srcfile.Path, CompareMethod.Text)
                        If Not Me.QAcmbSrcFile.Items.Contains(s$) Then
                            Me.QAcmbSrcFile.Items.Add(s$)
                            'get the right link type so to get right file path when come back from this dialog box
                            AdvancedMode = dm0060query.GetDM02_AdvancedMode(srcfile.Path)
                        End If
nextSrcObj:
                    Next
                Next srcSlide
            Next srcfile
            If Not Me.QAcmbSrcFile.Items.Contains(c_SelPres & gPres.Name) _
            AndAlso (Not gPres.Name Is Nothing) Then
                Me.QAcmbSrcFile.Items.Add(c_SelPres & gPres.Name)
            End If
        Else
            s$ = DMUtilities.FileSystem.Path.GetFileName(gSrcFile.FileName) 'get file name only for ppt desktop version
            i% = InStr(1, Me.QAcmbSrcFile.Items.ToString, gSrcFile.Path, CompareMethod.Text)

            Me.QAcmbSrcFile.Items.Add(s$)
            Me.QAcmbSrcFile.SelectedIndex = 0
            'get the right link type so to get right file path when come back from this dialog box
            AdvancedMode = dm0060query.GetDM02_AdvancedMode(gSrcFile.Path)

        End If
        gEvents = True

        ' Runs with gEvents already True, so the change handler does its work instead of exiting.
        If selectSource IsNot Nothing Then
            Me.QAcmbSrcFile.Text = selectSource
            QAcmbSrcFile_Change()
        End If
    End Sub


    ''' <summary>
    ''' Reads the chosen source entry, collects that file's slides into gOpenedFiles, and rebuilds
    ''' the slide combo from the search result.
    ''' </summary>
    Private Sub QAcmbSrcFile_Change()

        If Not gEvents Then Exit Sub

        ' Get the selected file.
        Dim ssf As iSrcFile = Nothing
        Dim stof As New OpenFileStruc, obj As New OpenFileStruc 'DM0060
        Dim txt$, i%, j%, k%
        Dim AdvancedMode As Boolean
        Dim dm0060query As New DM0060AdvancedQuery
        ' Events stay off until the slide combo is rebuilt, so changes made here do not re-enter.
        gEvents = False
        ' Remember selection
        txt$ = QAcmbSrcFile.Text

        'DM0060
        Dim s As Boolean = QAcmbSrcFile.IsDropDownOpen()

        If (s = True) Then

            QAcmbSrcFile.IsDropDownOpen = False
        End If


        Me.QAcmbSrcFile.IsDropDownOpen = False


        ' Empty text or the edited presentation's entry skips parsing; stof.Path is then not set
        ' here.
        If (txt$ <> "" And InStr(txt$, c_SelPres) = 0) Then

            'clear out array 
            'DM0060
            DM0060LinkSource.DM0060ReDimPreserve(stof, 0)
            DM0060LinkSource.DM0060ReDimPreserve(obj, 0)
            ' Find file name
            i% = InStr(txt$, DM0060LinkSource.c_Separator)
            If (i% <> 0) Then
                ' Text before the separator is taken as the file name.
                stof.FileName = Microsoft.VisualBasic.Left(txt$, i% - 1) '' this should be FileName only
                stof.Path = Microsoft.VisualBasic.Right(txt$, Len(txt$) - i% - Len(DM0060LinkSource.c_Separator) + 1)

            End If

            For i = 0 To gSrcFiles.Count - 1
                gSrcFile = gSrcFiles.Item(i)
                If gSrcFile.Path = stof.Path Then
                    For j = 1 To gSrcFile.SrcSlideCount()
                        Dim fileSlide As iSrcSlide
                        fileSlide = gSrcFile.SrcSlide(j)

                        obj.strSourceSlideFile = gSrcFile.Path
                        obj.strSourceSigName = fileSlide.Name
                        obj.strSourceSlideID = CStr(fileSlide.SlideID)
                        ' k counts slides added in this call: gOpenedFiles is replaced only when
                        ' the first one is added, so if no file matches, the previous collection
                        ' is passed on unchanged.
                        If k = 0 Then gOpenedFiles = New Collection
                        gOpenedFiles.Add(obj)
                        k += 1

                    Next
                    Exit For
                End If

            Next i

        End If
        Dim LinkSrcStructure As LinkSourceStructure = Nothing


        QAcmbSlide.Items.Clear()

        Dim srcSignature As String
        'get the right link type so to get right file path when come back from this dialog box
        AdvancedMode = dm0060query.GetDM02_AdvancedMode(stof.Path)
        Dim returnStucture As DMVBLibB.SearchSourceStructure
        returnStucture = DM0060SearchSource(AdvancedMode, gOpenedFiles)

        Dim itm As GenericItemStruc, SrcSlide As iSrcSlide
        For Each itm In returnStucture.SourceItems

            ' gSrcFile holds the file matched above, else the last one the loop assigned, or its
            ' earlier value when the loop did not run.
            SrcSlide = gSrcFile.SrcSlide(itm.strSourceSlideID)
            srcSignature = SrcSlide.Name
            QAcmbSlide.Items.Add(srcSignature)

        Next

        ' LastSourceSlideIndex is written by OK, so reopening restores the last chosen slide
        ' position.
        QAcmbSlide.SelectedIndex = LastSourceSlideIndex
        gEvents = True

    End Sub

    Private Sub QAbtnBrowseFile_Click()

        ' The window is hidden while the file-selection dialog runs and shown again afterwards.
        Me.QAwndEditSlideSource.Hide()

        'Associate the src file.
        Dim i%
        ''uses open dialog to keep the sequence of opened .ppt file(.ppt sequence has changed after using browse file in order pptdoes not worry about updating link, just update ppt/slides/file

        'PPTWND-227 PowerPoint 2010 hangs when the PPT Link Details Editor is opened.

        DM0060LinkSource.DM0060SourceSelectFile(Me.QAcmbSrcFile, Me)

        Me.QAwndEditSlideSource.Show()


    End Sub



#Region " DMLink.DLL Changes: Right Click Menu "


    ''' <summary>
    ''' Same parsing and collection as QAcmbSrcFile_Change, but gEvents is not changed here.
    ''' </summary>
    Private Sub QAbtnRefreshSlides_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles QAbtnRefreshSlides.Click
        'Causes changes in the source files to go...

        'DM0060
        Dim s As String, i As Integer, j As Integer, k As Integer
        Dim c As String

        Dim AdvancedMode As Boolean
        Dim dm0060query As New DM0060AdvancedQuery
        ' Reset on every refresh, before the slide list is rebuilt.
        gSrcSlideID = -1

        ' DM0002 - We want this to force a refresh.
        Dim stof As New OpenFileStruc, obj As New OpenFileStruc 'DM0060

        If (Me.QAcmbSrcFile.Text <> "" And InStr(Me.QAcmbSrcFile.Text, c_SelPres) = 0) Then

            'clear out array 
            'DM0060
            DM0060LinkSource.DM0060ReDimPreserve(stof, 0)
            DM0060LinkSource.DM0060ReDimPreserve(obj, 0)
            ' Find file name
            i = InStr(Me.QAcmbSrcFile.Text, DM0060LinkSource.c_Separator)
            If (i <> 0) Then
                stof.FileName = Microsoft.VisualBasic.Left(Me.QAcmbSrcFile.Text, i - 1) '' this should be FileName only
                stof.Path = Microsoft.VisualBasic.Right(Me.QAcmbSrcFile.Text, Len(Me.QAcmbSrcFile.Text) - i - Len(DM0060LinkSource.c_Separator) + 1)
                ' Found something
            End If

            For i = 0 To gSrcFiles.Count - 1
                gSrcFile = gSrcFiles.Item(i)
                If gSrcFile.Path = stof.Path Then 'find opened ppt file which needs to be refreshed
                    For j = 1 To gSrcFile.SrcSlideCount()
                        Dim fileSlide As iSrcSlide
                        fileSlide = gSrcFile.SrcSlide(j)

                        obj.strSourceSlideFile = gSrcFile.Path
                        obj.strSourceSigName = fileSlide.Name
                        obj.strSourceSlideID = CStr(fileSlide.SlideID)
                        If k = 0 Then gOpenedFiles = New Collection
                        gOpenedFiles.Add(obj)
                        k += 1

                    Next
                    Exit For
                End If

            Next i
        End If


        'get the right link type so to get right file path when come back from this dialog box
        AdvancedMode = dm0060query.GetDM02_AdvancedMode(stof.Path)
        Dim returnStucture As DMVBLibB.SearchSourceStructure
        returnStucture = DM0060SearchSource(AdvancedMode, gOpenedFiles)

        Dim itm As GenericItemStruc, SrcSlide As iSrcSlide


        ' Refresh the combo box.
        Me.QAcmbSlide.Items.Clear()

        For Each itm In returnStucture.SourceItems


            SrcSlide = gSrcFile.SrcSlide(itm.strSourceSlideID)
            c = SrcSlide.Name
            Me.QAcmbSlide.Items.Add(c)
        Next

        Me.QAcmbSlide.SelectedIndex = LastSourceSlideIndex

    End Sub

#End Region


    Private Sub QAbtnViewSrc_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles QAbtnViewSrc.Click

        Me.QAwndEditSlideSource.Hide()

        'Causes changes in the source files to go...
        Dim strLink As String

        If Me.QAcmbSrcFile.Text = "" Then Exit Sub


        ''uses open dialog to keep the sequence of opened .ppt file(.ppt sequence has changed after using browse file in order pptdoes not worry about updating link, just update ppt/slides/file
        If (InStr(Me.QAcmbSrcFile.Text, "* ") <> 0) Then

            Exit Sub
        Else
            DM0060LinkSource.DM0060SourceViewFile(Me.QAcmbSrcFile, Me)

        End If

        Me.QAwndEditSlideSource.Show()
    End Sub

    ''' <summary>
    ''' Builds the new link for slide gSrcDialog.CurSlide of ActivePres and stores it in
    ''' gSrcDialog.ReturnVal.
    ''' </summary>
    Private Sub QAbtnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles QAbtnOk.Click
        Dim stof As OpenFileStruc
        Dim lNewLink As String
        Dim lSrcSlideNo As Integer 'DM0060

        ' Don't want any events firing while closing the dialog box.
        gEvents = False


        With gSrcDialog

            'See if we have a slide selected.
            If Me.QAcmbSlide.Text = "" Then
                MsgBox("You must specify a source slide.", MsgBoxStyle.Exclamation, gApplName)
                ' Events are restored only on this early exit; after a completed OK they stay off.
                gEvents = True
                Exit Sub
            End If

            'DM0060
            If Me.QAcmbSrcFile.Text = "" Then
                ' With no source file, lSrcSlideNo stays 0 and LastSourceSlideIndex keeps its old
                ' value.
                GoTo getAnchor

            ElseIf Not (InStr(Me.QAcmbSrcFile.Text, c_SelPres) = 0) Then

                LastSourceFile = gPres.Name
                LastSourceFileIndex = 999 ' set to to exceed any index

                ' For the edited presentation the slide ID is converted within ActivePres.
                lSrcSlideNo = LSrcSlideIDToNum(ActivePres, gSrcSlideID)

            Else
                'clear out array 
                DM0060LinkSource.DM0060ReDimPreserve(stof, 0)
                'Find file name
                Dim i$, j% 'DM0060
                i$ = InStr(Me.QAcmbSrcFile.Text, DM0060LinkSource.c_Separator)
                lSrcSlideNo = gSrcSlideID

                If (i$ <> 0) Then
                    stof.Path = Microsoft.VisualBasic.Right(Me.QAcmbSrcFile.Text, Len(Me.QAcmbSrcFile.Text) - i$ - Len(DM0060LinkSource.c_Separator) + 1)

                End If
                ' Otherwise the slide number comes from the source file path and gSrcSlideID.
                lSrcSlideNo = DM0060OpenPowerPointFiles.DM0060LinkIDToNum(stof.Path, gSrcSlideID)
            End If
            LastSourceSlideIndex = Me.QAcmbSlide.SelectedIndex() 'DM0060 set last selected source slide index

getAnchor:

            'DM02 SE2 create link using Advanced Shape ID link method
            ' Set link string.
            lNewLink = DM02_PowerPointDialogSlideSource_CreateLink(gPPTVersion, lSrcSlideNo)
            gSrcDialog.ReturnVal = DM0060CommonLinkHandler(ActivePres.Slides(gSrcDialog.CurSlide), lNewLink)

            ' Fire the destination change event.
            'NCR00030346 Added DestBtnClick parm TRUE
            DM0032()
            Dim enableUpdatePrompt As Boolean = DM0035()
            Static enableDialog As Boolean
            If enableDialog = True AndAlso enableUpdatePrompt = True Then
                gSrcDialog.ReturnVal = DM0060CommonLinkHandler(ActivePres.Slides(gSrcDialog.CurSlide), lNewLink)
            End If
        End With


    End Sub

    ''' <summary>
    ''' Hides the window without writing gSrcDialog.ReturnVal.
    ''' </summary>
    Private Sub QAbtnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles QAbtnCancel.Click
        ' Cancel.
        Me.QAwndEditSlideSource.Hide()


    End Sub

End Class
End Namespace
