Imports DMLinkLib.BrowseFiles
Imports DMVBLibB
Imports EvtaTra.Utilities
Imports BelreVo.Utilities.OfficeProgressMeter
Imports Microsoft.Office.Interop

''' <summary>
''' The Edit Source window over the selection's linked items: it shows their source (the first
''' item's), and a workbook browsed to becomes their source, from which they are updated at once.
''' The source types are listed by number (ListIndex), their names being numbered strings.
''' </summary>
Partial Public Class fEditSource

    Private Sub fEditSource_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        For lType As Integer = DMVBLibB.mConst.dmSrcFileTypeUnchanged To DMVBLibB.mConst.dmSrcFileTypePPTOpen
            QAcmbSrcType.AddItem("")
        Next
        QAcmbSrcType.ListIndex = DMVBLibB.mConst.dmSrcFileTypeXLRanges
        ShowSource()
    End Sub

    Private Sub ShowSource()
        Dim lSrcLM As iSrcLM = LinkObjects.Item(1).SrcLM
        _origFileName = lSrcLM.FileName
        _origPath = lSrcLM.PathToTry()
        QAcmbFile.Clear()
        QAcmbFile.AddItem(_origFileName)
        QAcmbFile.ListIndex = 0
        QAtxtPath.Text = _origPath
        QAcmbPrimary.Clear()
        QAcmbPrimary.AddItem(lSrcLM.DMSheetSlide)
        QAcmbPrimary.ListIndex = 0
        QAtxtAddr.Text = lSrcLM.AddrActual
    End Sub

    Private Sub QAbtnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles QAbtnOK.Click
        Close()
    End Sub

    Private Sub QAbtnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles QAbtnCancel.Click
        Close()
    End Sub

    Private Sub QAbtnView_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles QAbtnView.Click
        mDOM.oGlobal.ViewSourceForLinkObject(LinkObjects.Item(1))
    End Sub

    ''' <summary>
    ''' The file browsed to (of the type chosen) is located; found, it becomes the items' source and
    ''' they are updated from it. What was not found is told to the user.
    ''' </summary>
    Private Sub UpdateSource(ByVal vBrowseOption As BrowseOption)
        Dim lFilters As (filter As String, filterNoBackSlash As String)
        If Not TryGetBrowseFilters(lFilters) Then Exit Sub
        Dim lDocId As String = ""
        Dim lFullName As String = PromptForNewSourceFileFullPath(vBrowseOption, _origPath, lFilters, lDocId)
        If String.IsNullOrEmpty(lFullName) Then Exit Sub
        Dim lMessage As String = ""
        Dim lSrcFile As iSrcFile = GetNewSourceFile(lDocId, IO.Path.GetDirectoryName(lFullName), IO.Path.GetFileName(lFullName), IO.Path.GetExtension(lFullName), lMessage)
        If lSrcFile Is Nothing Then
            If lMessage <> "" Then iScreen.DMMsgBox("", lMessage, MsgBoxStyle.Exclamation, DMVBLibB.mConst.dmPlainCaption, Nothing, 0UI)
            Exit Sub
        End If
        _viewModel.UpdateMainSplitButton(vBrowseOption)
        mLinkedItemsWizard.SetSourceFile(LinkObjects, lSrcFile)
        Dim lCancelled As Boolean
        Dim lTried, lLocateResult, lDestType, lOKs As Long
        UpdateLinkedItemsWithProgressMeter(lCancelled, lTried, lLocateResult, lDestType, False, 0, New iCollection, New iSrcLMs, Nothing, lOKs)
        ShowSource()
    End Sub

    ''' <summary>The items brought up to date from their source; a failure is logged and the others go on.</summary>
    Private Sub UpdateLinkedItems(ByVal vPM As ProgressMeter, ByRef rCancelled As Boolean, ByRef rTried As Long, ByRef rLocateResult As Long, ByRef rDestType As Long, ByVal vRestoreFullScale As Boolean, ByVal vSelFontColor As Long, ByVal vBadLinkObjects As iCollection, ByVal vBadSrcLMs As iSrcLMs, ByVal vOrig As Word.Range, ByRef rOKs As Long)
        rTried = LinkObjects.Count()
        rOKs = mDOM.oGlobal.UpdateLinks(LinkObjects)
    End Sub

End Class
