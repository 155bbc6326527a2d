Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.UIControls

Partial Public Class fImportTabbedTable
	Inherits CompatibleWindow
	''' <summary>
	''' Cleared while Init sets the starting values and set again afterwards. Only the two
	''' TextChanged handlers check it; the spin handlers do not.
	''' </summary>
	Private bEventsOn As Boolean
	Private gExistingTabStopsOffPage As Boolean
	''' <summary>
	''' This is the upper limit and the fallback value for the first column width percentage. Both
	''' typed text and spins are held within 0 and 100.
	''' </summary>
	Private Const gcSpinnerval As Long = 100

	Public Enum TitleMode
		Import
		Export
	End Enum

	Public Sub New(ByVal vTitleMode As fImportTabbedTable.TitleMode, ByVal parentHWnd As IntPtr, ByVal vDefHeaderRows As Long, ByVal vMaxHeaderRows As Long, ByVal vDefColSpacing As Long,
				   ByVal vDefFirstColWidthPercentage As Long, ByVal vExistingTabStopsOffPage As Boolean)
		MyBase.New(parentHWnd)

		' This call is required by the designer.
		InitializeComponent()

		' Init runs before any handler is attached, so the starting values it sets fire no change
		' or click handlers.
		Call Init(vTitleMode, vDefHeaderRows, vMaxHeaderRows, vDefColSpacing, vDefFirstColWidthPercentage, vExistingTabStopsOffPage)

		' Attached after Init so that only user edits and spins reach these handlers.
		AddHandler QAtxtHeaderRows.TextChanged, AddressOf QAtxtHeaderRows_Change
		AddHandler QAspnHeaderRows.SpinUp, AddressOf QAspnHeaderRows_SpinUp
		AddHandler QAspnHeaderRows.SpinDown, AddressOf QAspnHeaderRows_SpinDown
		AddHandler QArbtnExcelProportions.Click, AddressOf QArbtnExcelProportions_Click
		AddHandler QArbtnDistributeEvenly.Click, AddressOf QArbtnDistributeEvenly_Click
		AddHandler QArbtnRetainTabStops.Click, AddressOf QArbtnRetainTabStops_Click
		AddHandler QAchkboxSpecifyFirstColWidth.Click, AddressOf QAchkboxSpecifyFirstColWidth_Click
		AddHandler QAtxtSpecifyFirstColWidth.TextChanged, AddressOf QAtxtSpecifyFirstColWidth_Change
		AddHandler QAspnSpecifyFirstColWidth.SpinUp, AddressOf QAspnSpecifyFirstColWidth_SpinUp
		AddHandler QAspnSpecifyFirstColWidth.SpinDown, AddressOf QAspnSpecifyFirstColWidth_SpinDown
		AddHandler QAbtnOK.Click, AddressOf QAbtnOK_Click
		AddHandler QAbtnCancel.Click, AddressOf QAbtnCancel_Click
	End Sub

	''' <summary>
	''' Upper bound for the header rows box. Init sets it once from the constructor's maximum, and
	''' the typing and spin handlers read it.
	''' </summary>
	Private gMaxHeaderRows As Long

	''' <summary>
	''' The title (import or export), the header rows (up to vMaxHeaderRows), the column spacing
	''' (the table's proportions, even, or the tab stops, which can't be kept when some lie off the
	''' page) and the first column's width as a percentage when it is given.
	''' </summary>
	Private Sub Init(ByVal vTitleMode As TitleMode, ByVal vDefHeaderRows As Long, ByVal vMaxHeaderRows As Long, ByVal vDefColSpacing As Long,
					 ByVal vDefFirstColWidthPercentage As Long, ByVal vExistingTabStopsOffPage As Boolean)
		bEventsOn = False
		Title = If(vTitleMode = TitleMode.Import, "Import Tabbed Table", "Export Tabbed Table")
		gMaxHeaderRows = vMaxHeaderRows
		gExistingTabStopsOffPage = vExistingTabStopsOffPage
		' A default above the maximum is cut down; for example, default 5 with maximum 3 shows 3.
		QAtxtHeaderRows.Text = CStr(Math.Min(vDefHeaderRows, vMaxHeaderRows))
		' Only the values 0, 1 and 2 select an option. With 2 while tab stops lie off the page, no
		' option starts checked.
		QArbtnExcelProportions.IsChecked = vDefColSpacing = 0
		QArbtnDistributeEvenly.IsChecked = vDefColSpacing = 1
		QArbtnRetainTabStops.IsChecked = vDefColSpacing = 2 AndAlso Not vExistingTabStopsOffPage
		QArbtnRetainTabStops.IsEnabled = Not vExistingTabStopsOffPage
		QAchkboxSpecifyFirstColWidth.IsChecked = vDefFirstColWidthPercentage > 0
		' With no positive percentage, the box starts at the upper limit of 100 and stays disabled
		' until the checkbox is ticked.
		QAtxtSpecifyFirstColWidth.Text = CStr(If(vDefFirstColWidthPercentage > 0, vDefFirstColWidthPercentage, gcSpinnerval))
		' This must follow the checkbox and radio settings above, because it reads them to decide
		' the enabled state.
		EnableFirstColWidth()
		bEventsOn = True
	End Sub

	Public ReadOnly Property HeaderRows As Long
		Get
			' Val reads only the leading number of the text, so "3 rows" gives 3 and text with no
			' leading digits gives 0. The change handler already holds the value within 0 and the
			' maximum.
			Return CLng(Val(QAtxtHeaderRows.Text))
		End Get
	End Property

	Private Sub EnableFirstColWidth()
		' The width can be given only when the box is ticked and tab stops are not retained. A
		' Nothing check state counts as unchecked.
		Dim specify As Boolean = QAchkboxSpecifyFirstColWidth.IsChecked.GetValueOrDefault() AndAlso Not QArbtnRetainTabStops.IsChecked.GetValueOrDefault()
		QAtxtSpecifyFirstColWidth.IsEnabled = specify
		QAspnSpecifyFirstColWidth.IsEnabled = specify
	End Sub

	''' <summary>
	''' Keeps a number typed in within 0 and vMax.
	''' </summary>
	Private Shared Sub KeepInRange(vTextBox As System.Windows.Controls.TextBox, vMax As Long)
		' For example, "150" with vMax 100 becomes 100, "-5" becomes 0, and "12x" becomes 12.
		Dim value As Long = CLng(Val(vTextBox.Text))
		Dim kept As Long = Math.Max(0, Math.Min(vMax, value))
		' Writing only when the text differs matters because setting Text raises TextChanged
		' again, which calls back here. The second pass finds the text equal and stops.
		If CStr(kept) <> vTextBox.Text Then vTextBox.Text = CStr(kept)
	End Sub

	Private Shared Sub Spin(vTextBox As System.Windows.Controls.TextBox, vStep As Long, vMax As Long)
		' Adds the step to the parsed value and then clamps, so spinning up at 100 with vMax 100
		' stays at 100 and spinning down at 0 stays at 0. The new text raises TextChanged, whose
		' handler finds it already in range.
		vTextBox.Text = CStr(Math.Max(0, Math.Min(vMax, CLng(Val(vTextBox.Text)) + vStep)))
	End Sub

	Private Sub QAtxtHeaderRows_Change(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
		If bEventsOn Then KeepInRange(QAtxtHeaderRows, gMaxHeaderRows)
	End Sub

	Private Sub QAspnHeaderRows_SpinUp(sender As Object, e As System.Windows.RoutedEventArgs)
		Spin(QAtxtHeaderRows, 1, gMaxHeaderRows)
	End Sub

	Private Sub QAspnHeaderRows_SpinDown(sender As Object, e As System.Windows.RoutedEventArgs)
		Spin(QAtxtHeaderRows, -1, gMaxHeaderRows)
	End Sub

	''' <summary>
	''' Each option click and the checkbox click re-run EnableFirstColWidth, because choosing or
	''' leaving the retain tab stops option changes whether the width can be set.
	''' </summary>
	Private Sub QArbtnExcelProportions_Click(sender As Object, e As System.Windows.RoutedEventArgs)
		EnableFirstColWidth()
	End Sub

	Private Sub QArbtnDistributeEvenly_Click(sender As Object, e As System.Windows.RoutedEventArgs)
		EnableFirstColWidth()
	End Sub

	Private Sub QArbtnRetainTabStops_Click(sender As Object, e As System.Windows.RoutedEventArgs)
		EnableFirstColWidth()
	End Sub

	Private Sub QAchkboxSpecifyFirstColWidth_Click(sender As Object, e As System.Windows.RoutedEventArgs)
		EnableFirstColWidth()
	End Sub

	Private Sub QAtxtSpecifyFirstColWidth_Change(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
		If bEventsOn Then KeepInRange(QAtxtSpecifyFirstColWidth, gcSpinnerval)
	End Sub

	Private Sub QAspnSpecifyFirstColWidth_SpinUp(sender As Object, e As System.Windows.RoutedEventArgs)
		Spin(QAtxtSpecifyFirstColWidth, 1, gcSpinnerval)
	End Sub

	Private Sub QAspnSpecifyFirstColWidth_SpinDown(sender As Object, e As System.Windows.RoutedEventArgs)
		Spin(QAtxtSpecifyFirstColWidth, -1, gcSpinnerval)
	End Sub

	Private Sub QAbtnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
		' Cancelled is set before Close, so it already records which button ended the dialog once
		' the window has closed.
		Cancelled = False
		Close()
	End Sub

	Private Sub QAbtnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
		Cancelled = True
		Close()
	End Sub
End Class
