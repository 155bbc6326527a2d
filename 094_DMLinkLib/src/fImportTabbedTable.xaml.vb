Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.UIControls

Partial Public Class fImportTabbedTable
	Inherits CompatibleWindow
	Private bEventsOn As Boolean
	Private gExistingTabStopsOffPage As Boolean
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
End Class
