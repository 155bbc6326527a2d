' Runs a dialog that shows, for each origin cell, the cells depending on it, and lets the user
' jump to one or edit one. Init stores the origin models, the source workbook and the current
' selection, then fills the combo. Choosing an origin fills the grid with one row per dependent,
' in the order of that origin's Dependents list, and SelectedDependent relies on that order to map
' a grid row back to a Range. OK, Edit and double-click move to the dependent through
' GoToDependent, Cancel reselects the selection saved in Init, and every close clears the
' highlight.
Imports BrataRex
Imports System.Collections.ObjectModel
Imports TalviDex.SmartAuditing
Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop.Excel

Namespace VbaForms

    Partial Public Class fSmartDependents
        Inherits SmartAuditingBase

        ''' <summary>
        ''' One model per combo entry, in the same order, so the combo's ListIndex indexes this list
        ''' directly.
        ''' </summary>
        Private _originCells As List(Of OriginCellDependentsModel)
        ''' <summary>
        ''' Selection taken before the dialog opened; Cancel selects it again.
        ''' </summary>
        Private _originalSelection As Range
        ''' <summary>
        ''' Workbook whose name decides whether a dependent's address is shown without its workbook
        ''' part.
        ''' </summary>
        Private _sourceWorkbook As Workbook
        Private _lastSelectedOriginCellIndex As Integer = -1
        Private ReadOnly _hiddenTypeHelper As HiddenTypeHelper

#Region "Constants"

        ''' <summary>
        ''' Key, together with the product, under which the window position is tracked.
        ''' </summary>
        Private Const FormName As String = "SmartDependentPrecedents"

#End Region

#Region "Properties"

        Private ReadOnly Property SelectedOriginCell() As OriginCellDependentsModel
            Get
                ' Throws when the combo has no selection (ListIndex -1), so callers check
                ' ListIndex first.
                Return _originCells(QAcmbOriginCells.ListIndex)
            End Get
        End Property

#End Region

#Region "Methods"

        Public Sub Init(originCellModels As List(Of OriginCellDependentsModel), sourceWorkbook As Workbook, originalSelection As Range)
            Try
                _originCells = originCellModels
                _sourceWorkbook = sourceWorkbook
                _originalSelection = originalSelection

                ' Each combo item is the origin's external A1 address passed through
                ' StripOffWorkbook, listed in the order of originCellModels.
                QAcmbOriginCells.ItemsSource = New ObservableCollection(Of String)(originCellModels.Select(Function(originCellModel) StripOffWorkbook(
                        originCellModel.OriginCell.Address(ReferenceStyle:=XlReferenceStyle.xlA1, External:=True))))
                QAcmbOriginCells.ListIndex = 0

            Catch e As Exception
                ' Logs and rethrows, so the caller still sees the failure.
                Logger.LogError(e)
                Throw
            End Try
        End Sub

        Private Function GetDependentDisplayAddress(dependent As Range, originalWorkbook As Workbook) As String
            Try
                Dim rangeAddress As String = dependent.Address(External:=True)
                ' Workbooks are matched by Name only; a dependent in any other workbook keeps its
                ' full external address.
                If CType(dependent.Worksheet.Parent, Workbook).Name = originalWorkbook.Name Then
                    Return StripOffWorkbook(rangeAddress)
                Else
                    Return rangeAddress
                End If
            Catch e As Exception
                Logger.LogError(e)
                Throw
            End Try
        End Function

        Private Function TryToConvertToExternalRangeAddress(rangeAddress As String, fallbackWorkbook As Workbook) As String
            Try
                If rangeAddress Is Nothing Then
                    Throw New ArgumentNullException(NameOf(rangeAddress))
                End If

                ' An address that already has a [workbook] part is returned unchanged; otherwise
                ' the fallback workbook is put back in.
                If Not rangeAddress.Contains("[") Then
                    Return RestoreStrippedWorkbook(rangeAddress, fallbackWorkbook)
                Else
                    Return rangeAddress
                End If
            Catch e As Exception
                ' Unlike the other helpers, this one swallows errors: it logs and returns the
                ' input, which is Nothing for a null address.
                Logger.LogError(e)
                Return rangeAddress
            End Try
        End Function

        Private Function RestoreStrippedWorkbook(rangeAddress As String, strippedWorkbook As Workbook) As String
            If rangeAddress Is Nothing Then
                Throw New ArgumentNullException(NameOf(rangeAddress))
            End If
            If strippedWorkbook Is Nothing Then
                Throw New ArgumentNullException(NameOf(strippedWorkbook))
            End If

            Dim workbookName As String = strippedWorkbook.Name
            ' An apostrophe marks a quoted sheet name, and the workbook must go inside the quotes.
            Dim sheetNameIndex As Integer = rangeAddress.IndexOf("'")

            ' Example with workbook Book1.xlsx: 'My Sheet'!$A$1 becomes '[Book1.xlsx]My
            ' Sheet'!$A$1, and Sheet1!$A$1 (no apostrophe) becomes [Book1.xlsx]Sheet1!$A$1.
            If sheetNameIndex <> -1 Then
                rangeAddress = String.Format("{0}[{1}]{2}",
                                             rangeAddress.Substring(0, sheetNameIndex + 1),
                                             workbookName,
                                             rangeAddress.Substring(sheetNameIndex + 1))
            Else
                rangeAddress = String.Format("[{0}]{1}", workbookName, rangeAddress)
            End If

            Return rangeAddress
        End Function

#End Region

#Region "Handlers"

        ''' <summary>
        ''' The dependent chosen in the grid, Nothing when none is.
        ''' </summary>
        Private ReadOnly Property SelectedDependent() As Range
            Get
                ' Both the combo and the grid need a selection; otherwise this returns Nothing,
                ' and callers then do nothing.
                If QAcmbOriginCells.ListIndex < 0 OrElse QAdatagridTracedCells.SelectedIndex < 0 Then Return Nothing
                ' Grid rows are built from Dependents in the same order, so the grid index picks
                ' the matching Range.
                Return SelectedOriginCell.Dependents(QAdatagridTracedCells.SelectedIndex)
            End Get
        End Property

        Private Sub fSmartDependents_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
            QAcmbOriginCells.SetFocus()
        End Sub

        Private Sub fSmartDependents_Closed(sender As Object, e As EventArgs)
            ' Runs however the window closes, so the highlight does not outlive the dialog.
            CellHighlighter.RemoveHighlightAndRestoreSelection()
        End Sub

        Private Sub QAcmbOriginCells_Enter(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs)
            _lastSelectedOriginCellIndex = QAcmbOriginCells.ListIndex
        End Sub

        ''' <summary>
        ''' Lists the dependents of the origin cell chosen in the combo.
        ''' </summary>
        Private Sub QAcmbOriginCells_Change(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
            ' The combo reports -1 while nothing is selected; return here instead of indexing the
            ' list with it.
            If QAcmbOriginCells.ListIndex < 0 Then Return
            _lastSelectedOriginCellIndex = QAcmbOriginCells.ListIndex
            ' Each row holds the display address, the full external address and the cell's
            ' displayed text.
            QAdatagridTracedCells.ItemsSource = SelectedOriginCell.Dependents.Select(
                Function(dependent) New CellModel(GetDependentDisplayAddress(dependent, _sourceWorkbook), dependent.Address(External:=True), CStr(dependent.Text))).ToList()
        End Sub

        Private Sub QAdatagridTracedCells_Change(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
            ' Highlighting follows the user's setting, and a grid change with no row chosen is
            ' ignored.
            If SelectedDependent IsNot Nothing AndAlso mSmartDepsPrecs.HighlightSelectedPrecedentDependent Then CellHighlighter.TryHighlightRange(SelectedDependent)
        End Sub

        ''' <summary>
        ''' Goes to the chosen dependent and closes.
        ''' </summary>
        Protected Overrides Sub QAbtnOK_Click()
            ' Navigation reads the grid selection, so it happens before Close.
            GoToDependent()
            Close()
        End Sub

        ''' <summary>
        ''' Puts the user's selection back and closes.
        ''' </summary>
        Protected Overrides Sub QAbtnCancel_Click()
            ' Closing first lets the Closed handler clear the highlight before the original sheet
            ' is activated and its range selected again; Select needs its sheet active.
            Close()
            _originalSelection.Worksheet.Activate()
            _originalSelection.Select()
        End Sub

        Protected Overrides Sub QAbtnEdit_Click()
            ' Passes the grid row index, which is -1 when no row is chosen.
            EditClick(QAdatagridTracedCells.SelectedIndex)
        End Sub

        Protected Overrides Sub QAbtnSettings_Click()
            ' The settings dialog gets this window's native handle.
            mSmartDepsPrecs.ShowSmartAuditingSettings(New System.Windows.Interop.WindowInteropHelper(Me).Handle)
        End Sub

        Protected Overrides Sub QAdatagridTracedCells_MouseDoubleClick()
            EditCell()
        End Sub

        ''' <summary>
        ''' Goes to the chosen dependent, closes and opens its formula for editing.
        ''' </summary>
        Protected Overrides Sub EditCell()
            ' There is nothing to edit when no row is chosen.
            If SelectedDependent Is Nothing Then Return
            GoToDependent()
            Close()
            ' The formula editor opens only after the dependent is selected and this dialog has
            ' closed.
            FormulaEditor.OpenFormulaEdit()
        End Sub

        Private Sub GoToDependent()
            Dim dependent As Range = SelectedDependent
            If dependent Is Nothing Then Return
            ' Runs before the move, because it restores the earlier selection and would otherwise
            ' undo the move.
            CellHighlighter.RemoveHighlightAndRestoreSelection()
            ' The workbook, then the sheet, must be active before Range.Select, which fails on an
            ' inactive sheet.
            CType(dependent.Worksheet.Parent, Workbook).Activate()
            dependent.Worksheet.Activate()
            dependent.Select()
        End Sub

#End Region

#Region "Constructor"

        Public Sub New()
            ' The base window is tied to the host application's main window handle.
            MyBase.New(CType(mDOM.HostApp.Hwnd, IntPtr))

            InitializeComponent()
            MyBase.Caption = "Smart Dependents"
            Me.Name = "QAwndSmartDependents"
            ' The window position is remembered per product under FormName.
            Dim windowPosition As New TrackedPosition(mDOM.oDMVBLib.iProduct(), FormName)
            InitTrackedWindow(windowPosition)
            _hiddenTypeHelper = New HiddenTypeHelper()

            ' Handlers are attached after InitializeComponent, once the named controls exist.
            AddHandler Me.Loaded, AddressOf fSmartDependents_Loaded
            AddHandler Me.Closed, AddressOf fSmartDependents_Closed
            AddHandler QAcmbOriginCells.GotKeyboardFocus, AddressOf QAcmbOriginCells_Enter
            AddHandler QAcmbOriginCells.SelectionChanged, AddressOf QAcmbOriginCells_Change
            AddHandler QAdatagridTracedCells.SelectionChanged, AddressOf QAdatagridTracedCells_Change
        End Sub

#End Region

    End Class

End Namespace
