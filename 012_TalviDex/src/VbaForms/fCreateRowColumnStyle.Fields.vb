Imports EvtaTra.UIControls.VBCompatibleControls
Imports Excel = Microsoft.Office.Interop.Excel

Namespace VbaForms
Partial Public Class fCreateRowColumnStyle

	'The scratch workbook the previews are made on (the user settings window's)
	Private gScratchWorkbook As ScratchWorkbook

	''' <summary>
	''' Opens on the row/column style vStyle of the settings vUserSettings (Nothing: a new one), its
	''' two styles chosen among the settings' styles.
	''' </summary>
	Friend Sub New(ByVal vUserSettings As cUserSettings, ByVal vStyle As cRowColumnStyle, ByVal vScratchWorkbook As ScratchWorkbook)
		MyBase.New(mDOM.ExcelHandle)
		InitializeComponent()
		gUserSettings = vUserSettings
		Style = vStyle
		gScratchWorkbook = vScratchWorkbook
		InitializeFields()
	End Sub

	Private Sub InitializeFields()
		Dim lNames As List(Of String) = gUserSettings.Styles.GetStyleNames()
		If Style IsNot Nothing Then Title = "Edit Row/Column Style"
		QAtxtName.Text = Style?.Name
		For Each lPart In {(QAcmbFirstStyle, Style?.FirstStyle), (QAcmbSecondStyle, Style?.SecondStyle)}
			lPart.Item1.List = {dmRowColumnStyleNone}.Concat(lNames).ToArray()
			lPart.Item1.ListIndex = lNames.IndexOf(lPart.Item2?.FriendlyName) + 1
		Next
		bInitialized = True
		UpdatePreview()
	End Sub

	''' <summary>
	''' The two styles chosen on a block of the scratch workbook's sheet, by rows and by columns,
	''' as Excel pictures them.
	''' </summary>
	Private Sub UpdatePreview() Handles QAcmbFirstStyle.SelectionChanged, QAcmbSecondStyle.SelectionChanged
		If Not bInitialized Then Return
		Dim lSheet As Excel.Worksheet = gScratchWorkbook?.Workbook()?.Worksheets(1)
		For Each lPreview In {(rowImgPreview, cRowColumnStyleToggle.Orientation.Row), (columnImgPreview, cRowColumnStyleToggle.Orientation.Column)}
			lPreview.Item1.Clear()
			If lSheet Is Nothing Then Return
			lSheet.Cells.Clear()
			Dim lBlock As Excel.Range = lSheet.Cells(1, 1).Resize(4, 4)
			lBlock.Value = 100
			If Not ApplyToRange(lBlock, lPreview.Item2) Then Continue For
			lBlock.CopyPicture(Excel.XlPictureAppearance.xlScreen, Excel.XlCopyPictureFormat.xlBitmap)
			lPreview.Item1.SetImageFromClipboard()
		Next
	End Sub

	''' <summary>
	''' The row/column style of the two styles chosen (None: no style) goes among the settings'
	''' row/column styles: in the edited one's place, or with Save As New (or for a new one) at
	''' their end; a name that is empty or another row/column style's is refused.
	''' </summary>
	Private Sub QAbtnOK_Click() Handles QAbtnOK.Click
		Dim lStyle As New cRowColumnStyle(Trim(QAtxtName.Text), gUserSettings.Styles.Item(QAcmbFirstStyle.SelectedItem?.ToString()),
										  gUserSettings.Styles.Item(QAcmbSecondStyle.SelectedItem?.ToString()), If(Style Is Nothing, 0, Style.AccessLevel))
		If Not PutStyle(gUserSettings.RowColumnStyles.Styles, lStyle, If(bSaveAsNew, Nothing, Style)) Then
			bSaveAsNew = False
			DMVBLibB.iScreen.DMMsgBox("", "Please give the row/column style a name that no other row/column style has.", MsgBoxStyle.Exclamation, "BelreVo", Nothing, 0UI)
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
