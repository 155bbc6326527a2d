Imports EvtaTra.UIControls.VBCompatibleControls
Imports Excel = Microsoft.Office.Interop.Excel

Namespace VbaForms
Partial Public Class fCreateTableStyle

    'The scratch workbook the preview is made on (the user settings window's)
    Private gScratchWorkbook As ScratchWorkbook

    ''' <summary>
    ''' Opens on the table style vStyle of the settings vUserSettings (Nothing: a new one), its parts
    ''' chosen among the settings' styles.
    ''' </summary>
    Friend Sub New(ByVal vUserSettings As cUserSettings, ByVal vStyle As cTableStyle, ByVal vScratchWorkbook As ScratchWorkbook)
        MyBase.New(mDOM.ExcelHandle)
        InitializeComponent()
        gUserSettings = vUserSettings
        Style = vStyle
        gScratchWorkbook = vScratchWorkbook
        InitializeFields()
    End Sub

    ''' <summary>
    ''' The parts' combo boxes, by the cTableStyle field each sets; each lists None, then the
    ''' settings' styles.
    ''' </summary>
    Private Function PartCombos() As Dictionary(Of String, CompatibleComboBox)
        Return New Dictionary(Of String, CompatibleComboBox) From {
            {"InteriorStyle", QAcmbInteriorStyle}, {"TopRowStyle", QAcmbTopRowStyle}, {"BottomRowStyle", QAcmbBottomRowStyle},
            {"LeftColumnStyle", QAcmbLeftColumnStyle}, {"RightColumnStyle", QAcmbRightColumnStyle}}
    End Function

    Private Sub InitializeFields()
        Dim lNames As List(Of String) = gUserSettings.Styles.GetStyleNames()
        If Style IsNot Nothing Then Title = "Edit Table Style"
        QAtxtName.Text = Style?.Name
        For Each lPart In PartCombos()
            lPart.Value.List = {dmTableStyleNone}.Concat(lNames).ToArray()
            lPart.Value.ListIndex = If(Style Is Nothing, 0, lNames.IndexOf(CType(GetType(cTableStyle).GetField(lPart.Key).GetValue(Style), cStyle)?.FriendlyName) + 1)
        Next
        bInitialized = True
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' The table style the fields give: its name and, for each part, the style chosen (None: no
    ''' style).
    ''' </summary>
    Private Function FieldsStyle() As cTableStyle
        Dim lStyle As New cTableStyle(Trim(QAtxtName.Text), vAccessLevel:=If(Style Is Nothing, 0, Style.AccessLevel))
        For Each lPart In PartCombos()
            GetType(cTableStyle).GetField(lPart.Key).SetValue(lStyle, gUserSettings.Styles.Item(lPart.Value.SelectedItem?.ToString()))
        Next
        Return lStyle
    End Function

    ''' <summary>
    ''' The table style the fields give on a small table of the scratch workbook's sheet, as Excel
    ''' pictures it.
    ''' </summary>
    Private Sub UpdatePreview() Handles QAcmbInteriorStyle.SelectionChanged, QAcmbTopRowStyle.SelectionChanged, QAcmbBottomRowStyle.SelectionChanged,
            QAcmbLeftColumnStyle.SelectionChanged, QAcmbRightColumnStyle.SelectionChanged
        If Not bInitialized Then Return
        imgPreview.Clear()
        Dim lSheet As Excel.Worksheet = gScratchWorkbook?.Workbook()?.Worksheets(1)
        If lSheet Is Nothing Then Return
        lSheet.Cells.Clear()
        Dim lTable As Excel.Range = lSheet.Cells(1, 1).Resize(5, 4)
        lTable.Value = 100
        FieldsStyle().Apply(New StyleInformation(lTable))
        lTable.CopyPicture(Excel.XlPictureAppearance.xlScreen, Excel.XlCopyPictureFormat.xlBitmap)
        imgPreview.SetImageFromClipboard()
    End Sub

    ''' <summary>
    ''' The table style the fields give goes among the settings' table styles: in the edited one's
    ''' place, or with Save As New (or for a new one) at their end; a name that is empty or another
    ''' table style's is refused.
    ''' </summary>
    Private Sub QAbtnOK_Click() Handles QAbtnOK.Click
        Dim lStyle As cTableStyle = FieldsStyle()
        If Not PutStyle(gUserSettings.TableStyles.Styles, lStyle, If(bSaveAsNew, Nothing, Style)) Then
            bSaveAsNew = False
            DMVBLibB.iScreen.DMMsgBox("", "Please give the table style a name that no other table style has.", MsgBoxStyle.Exclamation, "BelreVo", Nothing, 0UI)
            Return
        End If
        NewStyle = lStyle
        DialogResult = True
    End Sub

    Private Sub QAbtnSaveAsNew_Click() Handles QAbtnSaveAsNew.Click
        bSaveAsNew = True
        QAbtnOK_Click()
    End Sub

    Private Sub QAbtnCancel_Click() Handles QAbtnCancel.Click
        DialogResult = False
    End Sub

End Class
End Namespace
