Imports DMVBLibB
Imports Microsoft.Office.Interop
Imports EvtaTra.UIControls.VBCompatibleControls

Partial Public Class fExportByName
    Inherits CompatibleWindow


    ''' <summary>
    ''' Stays False until WindowLoaded has set the first selections, so the source handlers below do
    ''' not rebuild the list for each of those settings; WindowLoaded then calls FillList once
    ''' itself.
    ''' </summary>
    Public bEventsOn As Boolean


    'these variables to hold the list of name fromats
    Private gTableNames()() As Object
    Private gChartNames()() As Object
    ''' <summary>
    ''' These texts are shown in the combo boxes and are also the values the handlers compare
    ''' against, so changing a text here also changes which branch the code takes.
    ''' </summary>
    Const gcExcelTables As String = "Excel tables"
    Const gcExcelCharts As String = "Excel charts"
    Const gcPPT As String = "PowerPoint"
    Const gcWord As String = "Word"
    Const gcPicture As String = "Picture"
    Const gcText As String = "Text (single cells only)"
    Const gcWordTable As String = "Word Table"
    Const gcTabbedTable As String = "Tabbed Table"
    Const gcEmbXLS As String = "Excel sheet"
    Const gcEmbXLC As String = "Excel chart"
    Const gcMSGraph As String = "MSGraph chart"

    Public Sub New(vOwnerHandler As IntPtr)
        ' The owner handle goes to the base window before any of this window's controls are
        ' created.
        MyBase.New(vOwnerHandler)
        InitializeComponent()

        ' Init must follow InitializeComponent, because the controls named in the XAML are
        ' only created there.
        Init()
    End Sub

    ''' <summary>
    ''' Lists the open workbooks as sources and the kinds of item and target application.
    ''' </summary>
    Private Sub Init()
        QAcmbSourceType.Items.Add(gcExcelTables)
        QAcmbSourceType.Items.Add(gcExcelCharts)
        QAcmbDestApp.Items.Add(gcPPT)
        QAcmbDestApp.Items.Add(gcWord)
        ' Only workbooks that are open when the window is built are listed here; QAbtnBrowse_Click
        ' adds any workbook it opens later.
        For Each vWkb As Excel.Workbook In mDOM.HostApp.Workbooks
            QAcmbSourceFile.Items.Add(vWkb.Name)
        Next
        ' Column 0 holds the name and column 1 holds the reference or sheet name.
        ' QAbtnExport_Click reads SubItems(1) to find a chart's sheet.
        QAlstMain.View = System.Windows.Forms.View.Details
        QAlstMain.FullRowSelect = True
        QAlstMain.MultiSelect = False
        QAlstMain.Columns.Add("Name", 200)
        QAlstMain.Columns.Add("Refers to", 250)
    End Sub

    ''' <summary>
    ''' Starts on the active workbook, its tables, and PowerPoint.
    ''' </summary>
    Private Sub WindowLoaded(sender As Object, e As System.Windows.RoutedEventArgs)
        ' If no workbook is active, the source stays unselected, SourceWkb returns Nothing, and
        ' the list stays empty.
        If mDOM.HostApp.ActiveWorkbook IsNot Nothing Then QAcmbSourceFile.SelectedItem = mDOM.HostApp.ActiveWorkbook.Name
        QAcmbSourceType.SelectedIndex = 0
        QAcmbDestApp.SelectedIndex = 0
        ' This is set after the two selections above, so those changes fill nothing. The explicit
        ' FillList call below then fills the list once.
        bEventsOn = True
        FillList()
    End Sub

    Private Function SourceWkb() As Excel.Workbook
        If QAcmbSourceFile.SelectedItem Is Nothing Then Return Nothing
        Return mDOM.HostApp.Workbooks(CStr(QAcmbSourceFile.SelectedItem))
    End Function

    Private Function IsTables() As Boolean
        ' Any value other than the charts text counts as tables, including no selection, so named
        ' ranges are the default view.
        Return CStr(QAcmbSourceType.SelectedItem) <> gcExcelCharts
    End Function

    ''' <summary>
    ''' The named ranges of the source workbook, or its charts, with where each one is.
    ''' </summary>
    Private Sub FillList()
        QAlstMain.Items.Clear()
        Dim vWkb = SourceWkb()
        If vWkb IsNot Nothing Then
            If IsTables() Then
                ' RefersTo is the name's formula text, for example "=Data!$A$1:$C$4".
                For Each vName As Excel.Name In vWkb.Names
                    QAlstMain.Items.Add(New System.Windows.Forms.ListViewItem({vName.Name, CStr(vName.RefersTo)}))
                Next
            Else
                ' Only charts embedded on worksheets are listed. The second column holds the
                ' worksheet name, which the export uses to find the chart again.
                For Each vWks As Excel.Worksheet In vWkb.Worksheets
                    For Each vChartObject As Excel.ChartObject In vWks.ChartObjects
                        QAlstMain.Items.Add(New System.Windows.Forms.ListViewItem({vChartObject.Name, vWks.Name}))
                    Next
                Next
            End If
        End If
        ' Clearing the list drops any selection, so this turns off Export, Edit and Delete until
        ' an item is picked again.
        DoEnabling()
    End Sub

    Private Function SelectedItem() As System.Windows.Forms.ListViewItem
        If QAlstMain.SelectedItems.Count = 0 Then Return Nothing
        Return QAlstMain.SelectedItems(0)
    End Function

    Private Sub DoEnabling()
        Dim vHasItem As Boolean = SelectedItem() IsNot Nothing
        QAbtnExport.IsEnabled = vHasItem AndAlso QAcmbDestType.SelectedItem IsNot Nothing
        QAbtnEdit.IsEnabled = vHasItem AndAlso IsTables()
        QAbtnDelete.IsEnabled = vHasItem AndAlso IsTables()
        ' New does not need a selected item, only the tables view and a source workbook to add the
        ' name to.
        QAbtnNew.IsEnabled = IsTables() AndAlso SourceWkb() IsNot Nothing
    End Sub

    Private Sub QAbtnBrowse_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim vDialog As New Microsoft.Win32.OpenFileDialog With {.Filter = "Excel files|*.xls;*.xlsx;*.xlsm;*.xlsb|All files|*.*"}
        ' ShowDialog returns a nullable Boolean, so a cancelled dialog (False) and a missing
        ' result (Nothing) both exit here.
        If vDialog.ShowDialog() <> True Then Exit Sub
        Dim vWkb = mDOM.HostApp.Workbooks.Open(vDialog.FileName)
        ' The check keeps a workbook that is already listed from being added twice. If the
        ' selection then changes, the source handler refills the list.
        If Not QAcmbSourceFile.Items.Contains(vWkb.Name) Then QAcmbSourceFile.Items.Add(vWkb.Name)
        QAcmbSourceFile.SelectedItem = vWkb.Name
    End Sub

    Private Sub QAcmbSourceFile_SelectedIndexChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If bEventsOn Then FillList()
    End Sub

    Private Sub QAcmbSourceType_SelectedIndexChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If bEventsOn Then FillList()
    End Sub

    ''' <summary>
    ''' Names the current Excel selection in the source workbook.
    ''' </summary>
    Private Sub QAbtnNew_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' TryCast gives Nothing when the Excel selection is a chart, shape or other non-range
        ' object.
        Dim vRange = TryCast(mDOM.HostApp.Selection, Excel.Range)
        If vRange Is Nothing Then
            iScreen.DMMsgBox("", "Please select the range to name in Excel.", MsgBoxStyle.Exclamation, mConst.dmPlainCaption())
            Exit Sub
        End If
        ' InputBox returns "" when cancelled, so the next line treats cancel and an empty entry
        ' alike.
        Dim vName As String = InputBox("Name for " & vRange.Address, mConst.dmPlainCaption())
        If vName = "" Then Exit Sub
        ' The sheet name is quoted and Address is absolute. For example, A1:B2 on sheet Data
        ' becomes "='Data'!$A$1:$B$2".
        SourceWkb.Names.Add(vName, "='" & vRange.Worksheet.Name & "'!" & vRange.Address)
        FillList()
    End Sub

    ''' <summary>
    ''' Renames the selected name; it keeps the range it refers to.
    ''' </summary>
    Private Sub QAbtnEdit_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim vItem = SelectedItem()
        If vItem Is Nothing Then Exit Sub
        Dim vNewName As String = InputBox("New name for " & vItem.Text, mConst.dmPlainCaption(), vItem.Text)
        ' An empty entry or an unchanged name leaves the workbook untouched.
        If vNewName = "" OrElse vNewName = vItem.Text Then Exit Sub
        Dim vWkb = SourceWkb()
        ' RefersTo must be read before Delete, because the name can no longer be looked up once it
        ' is deleted.
        Dim vRefersTo As String = CStr(vWkb.Names.Item(vItem.Text).RefersTo)
        vWkb.Names.Item(vItem.Text).Delete()
        vWkb.Names.Add(vNewName, vRefersTo)
        FillList()
    End Sub

    Private Sub QAbtnDelete_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim vItem = SelectedItem()
        If vItem Is Nothing Then Exit Sub
        ' The name is removed at once, without asking for confirmation.
        SourceWkb.Names.Item(vItem.Text).Delete()
        FillList()
    End Sub

    Private Sub QAlstMain_SelectionChanged(sender As Object, e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs)
        DoEnabling()
    End Sub

    ''' <summary>
    ''' Sorts the list by the clicked column's text.
    ''' </summary>
    Private Sub QAlstMain_ColumnHeaderClicked(sender As Object, e As System.Windows.Forms.ColumnClickEventArgs)
        ' Each click sorts ascending by ordinal text, ignoring case, so "b10" comes before "b2".
        ' In the charts view, column 1 sorts by sheet name.
        Dim vItems = QAlstMain.Items.Cast(Of System.Windows.Forms.ListViewItem).OrderBy(Function(i) i.SubItems(e.Column).Text, StringComparer.OrdinalIgnoreCase).ToArray()
        QAlstMain.Items.Clear()
        QAlstMain.Items.AddRange(vItems)
    End Sub

    ''' <summary>
    ''' The forms an item can take in the chosen application.
    ''' </summary>
    Private Sub QAcmbDestApp_SelectedIndexChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Setting SelectedIndex to 0 below means a destination type is always chosen after an
        ' application change, so Export then depends only on the list selection.
        QAcmbDestType.Items.Clear()
        Dim vTypes() As String
        If CStr(QAcmbDestApp.SelectedItem) = gcWord Then
            vTypes = {gcPicture, gcWordTable, gcTabbedTable}
        Else
            vTypes = {gcPicture, gcText, gcEmbXLS, gcEmbXLC, gcMSGraph}
        End If
        For Each vType In vTypes
            QAcmbDestType.Items.Add(vType)
        Next
        QAcmbDestType.SelectedIndex = 0
        DoEnabling()
    End Sub

    ''' <summary>
    ''' Selects the named range or chart in Excel and sends it, under its name, to the target
    ''' application in the chosen form.
    ''' </summary>
    Private Sub QAbtnExport_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim vItem = SelectedItem()
        If vItem Is Nothing Then Exit Sub
        Dim vWkb = SourceWkb()
        If IsTables() Then
            ' The sheet is activated before Select, because a range can only be selected on the
            ' active sheet.
            Dim vRange As Excel.Range = vWkb.Names.Item(vItem.Text).RefersToRange
            vRange.Worksheet.Activate()
            vRange.Select()
        Else
            ' The chart is found through the sheet name in SubItems(1) and the chart name in Text,
            ' both filled by FillList.
            vWkb.Worksheets(vItem.SubItems(1).Text).ChartObjects(vItem.Text).Activate()
        End If
        Dim vType As String = CStr(QAcmbDestType.SelectedItem)
        Dim vResult As Integer
        ' Any application other than Word takes the PowerPoint branch. Picture falls to Case Else
        ' in both branches.
        If CStr(QAcmbDestApp.SelectedItem) = gcWord Then
            Select Case vType
                Case gcWordTable : vResult = CallWord().BuildWordTableCalledFromXL(vItem.Text)
                Case gcTabbedTable : vResult = CallWord().BuildTabbedTableCalledFromXL(vItem.Text)
                Case Else : vResult = CallWord().QuickGrabFromXL(vItem.Text)
            End Select
        Else
            Select Case vType
                Case gcText : vResult = CallPPT().ImportCellFromXLAsTextFromPPA(True, vItem.Text)
                Case gcEmbXLS : vResult = CallPPT().ImportXLRangeAsXLS(True, vItem.Text)
                Case gcEmbXLC : vResult = CallPPT().ImportXLRangeAsXLC(True, vItem.Text)
                Case gcMSGraph : vResult = CallPPT().ImportXLRangeAsMSGraph(True, vItem.Text)
                Case Else : vResult = CallPPT().ImportFromXLAsPictureFromPPA(vItem.Text)
            End Select
        End If
        ' The integer result from the export call is only written to the log and does not change
        ' what the window does.
        EvtaTra.Utilities.Logger.LogInfo("Export by name of " & vItem.Text & " as " & vType & ": " & vResult)
    End Sub

    Private Sub QAbtnClose_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

End Class
