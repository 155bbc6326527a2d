' Shows one cell's precedents in a grid and its formula in a rich text box, with each precedent's
' text in the formula drawn in its own colour. InitFormulaBar builds the coloured formula from
' parallel collections of precedent ranges and pieces, using FormulaColors to hand out colours.
' InitArrayFunctionPrecedents adds function precedents, which the grid lists after the cell
' precedents; SelectedPrecedent turns a grid index into an entry of either list. Choosing a row
' can highlight that precedent's cells. OK goes to the range, while Edit and double-click go to
' it, close the window, rehide items and open the formula editor. Every close clears the cell
' highlight through the Closed handler.
Imports BrataRex
Imports DMUtilities

Imports EvtaTra.Utilities.ExtensionMethods
Imports DMUtilities.RensaLorUtils.DisplayUtilities
Imports DMUtilities.RensaLorUtils
Imports EvtaTra.UIControls
Imports EvtaTra.UIControls.VBCompatibleControls
Imports TalviDex.SmartAuditing
Imports EvtaTra.Utilities
Imports GaldaTro
Imports GaldaTro.Precedents
Imports GaldaTro.iFormula
Imports DMUtilities.RensaLorUtils.XmlUtils
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Documents
Imports Excel = Microsoft.Office.Interop.Excel

Namespace VbaForms
Partial Public Class fSmartPrecedents
    Inherits SmartAuditingBase

    Private _originalFormulaPieces() As FmlaPiece
    Private _formulaPieces As List(Of FmlaPiece) = New List(Of FmlaPiece)
    Private Const FormName = "SmartDependentPrecedents"

    ''' <summary>
    ''' One Run per formula piece, filled by InitFormulaBar; keys are piece objects, so the same
    ''' piece object appearing twice makes Add throw.
    ''' </summary>
    Private _formulaPieceRunMappings As Dictionary(Of FmlaPiece, Run)
    ''' <summary>
    ''' Keyed by the first piece of each function's piece list, with the whole list as the value.
    ''' </summary>
    Private _arrayFunctionPieceMapping As Dictionary(Of iFormula.FmlaPiece, List(Of FmlaPiece))
    ''' <summary>
    ''' Keyed by piece text, so pieces with identical text share one brush.
    ''' </summary>
    Private _pieceColors As Dictionary(Of String, Brush)

    Private _colors As FormulaColors

    ''' <summary>
    ''' SelectedPrecedent relies on the grid listing these before _arrayFunctions.
    ''' </summary>
    Private _precedents As List(Of PrecedentBase)
    Private _arrayFunctions As List(Of FunctionPrecedentBase)

    Private ReadOnly _hiddenTypeHelper As HiddenTypeHelper

    Public Sub New()

        ' The Excel host window handle is passed to the base window as an IntPtr.
        MyBase.New(CType(mDOM.HostApp.Hwnd, IntPtr))

        ' Both lists start empty, so SelectedPrecedent returns Nothing until they are filled.
        _precedents = New List(Of PrecedentBase)
        _arrayFunctions = New List(Of FunctionPrecedentBase)

        ' This call is required by the designer.
        InitializeComponent()

        Caption = "Smart Precedents"
        Name = "QAwndSmartPrecedents"

        _hiddenTypeHelper = New HiddenTypeHelper()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Appends to _arrayFunctions without clearing it; InitFormulaBar replaces that list with an
    ''' empty one, so these entries survive only if this runs after it.
    ''' </summary>
    Private Sub InitArrayFunctionPrecedents(allFormulaPieces() As FmlaPiece)

        Try

            _arrayFunctionPieceMapping = New Dictionary(Of FmlaPiece, List(Of FmlaPiece))

            If allFormulaPieces Is Nothing OrElse allFormulaPieces.Length = 0 Then
                ' With no pieces the mapping stays empty and _arrayFunctions is left as it was.
                Logger.LogWarning($"{NameOf(allFormulaPieces)} is null or empty.")
                Return
            End If

            Dim arrayFuncPrecedents = PrecedentFactory.Instance().CreateFunctionPrecedents(allFormulaPieces)
            For Each arrayPrecedent As FunctionPrecedentBase In arrayFuncPrecedents.Keys
                _arrayFunctions.Add(arrayPrecedent)
                ' A second function whose first piece matches an existing key makes Add throw; the
                ' outer Catch then logs it and skips the remaining functions.
                _arrayFunctionPieceMapping.Add(arrayFuncPrecedents(arrayPrecedent).First, arrayFuncPrecedents(arrayPrecedent))
            Next

        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' precedentRanges and precedentRangePieces are 1-based Collections matched by index, so item i
    ''' of each must describe the same precedent.
    ''' </summary>
    Private Sub InitFormulaBar(formula As String, precedentRanges As Collection, precedentRangePieces As Collection, allFormulaPieces As FmlaPiece(), originCell As Excel.Range)

        _pieceColors = New Dictionary(Of String, Brush)
        _formulaPieceRunMappings = New Dictionary(Of FmlaPiece, Run)

        _colors = New FormulaColors

        _arrayFunctions = New List(Of FunctionPrecedentBase)

        Dim total As Integer = precedentRanges.Count
        For i As Integer = 1 To total
            Try
                ' Items that are not ranges become Nothing and get no colour; each item has its
                ' own Try, so one bad item does not stop the rest.
                Dim precRng = TryCast(precedentRanges.Item(i), Excel.Range)
                Dim precRngPiece = CType(precedentRangePieces.Item(i), FmlaPiece)

                ' Only precedents on the origin cell's sheet are coloured; pieces for other sheets
                ' stay black.
                If Not precRng Is Nothing AndAlso precRng.OnSameWorksheetAs(originCell) Then
                    AssignFormulaColors(precRngPiece.ThePiece)
                End If
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        Next

        QAtxtFormula.Document.Blocks.Clear()
        Dim paragraph = New Paragraph()

        ' Each piece gets its own Run, coloured by text lookup, so a reference that appears twice
        ' in the formula shows the same colour both times.
        For Each piece As FmlaPiece In allFormulaPieces
            Dim pieceText As String = piece.ThePiece
            Dim run = New Run(pieceText)
            run.Foreground = If(_pieceColors.ContainsKey(pieceText), _pieceColors(pieceText), Brushes.Black)
            paragraph.Inlines.Add(run)
            _formulaPieceRunMappings.Add(piece, run)
        Next
        QAtxtFormula.Document.Blocks.Add(paragraph)
        QAtxtFormula.Focus()

    End Sub

    ''' <summary>
    ''' The first time a text is seen it takes the next palette colour, and later repeats keep it;
    ''' for A1, B2, A1 the result is first colour, second colour, first colour.
    ''' </summary>
    Private Sub AssignFormulaColors(formulaPiece As String)

        Try

            If Not _pieceColors.ContainsKey(formulaPiece) Then
                _pieceColors.Add(formulaPiece, _colors.GetColor)
            End If

        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The range is selected before closing and is passed to RehideUnhiddenItemsIfDesired, and only
    ''' then does the formula editor open.
    ''' </summary>
    Private Sub EditFunctionPrecedent(precedent As FunctionPrecedentBase)
        SelectAndFocusOnRangeBehindSAWindow(precedent.Range, Me, True)
        CellHighlighter.RemoveHighlightAndRestoreSelection()
        Me.Close()
        _hiddenTypeHelper.RehideUnhiddenItemsIfDesired(precedent.Range)
        FormulaEditor.OpenFormulaEdit()
    End Sub

    ''' <summary>
    ''' The precedent chosen in the grid (the cell references, then the array functions), Nothing
    ''' when none is.
    ''' </summary>
    Private ReadOnly Property SelectedPrecedent() As PrecedentBase
        Get
            ' Example with 3 cell precedents and 2 functions: index 4 becomes 4 - 3 = 1 and gives
            ' _arrayFunctions(1), while index 5 gives Nothing.
            Dim index As Integer = QAdatagridTracedCells.SelectedIndex
            If index < 0 Then Return Nothing
            If index < _precedents.Count Then Return _precedents(index)
            index -= _precedents.Count
            Return If(index < _arrayFunctions.Count, _arrayFunctions(index), Nothing)
        End Get
    End Property

    Private Sub fSmartPrecedents_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        QAdatagridTracedCells.Focus()
    End Sub

    Private Sub fSmartPrecedents_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        CellHighlighter.RemoveHighlightAndRestoreSelection()
    End Sub

    ''' <summary>
    ''' Highlights the chosen precedent's cells (when the user wants it) and its piece of the formula.
    ''' </summary>
    Private Sub QAdatagridTracedCells_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles QAdatagridTracedCells.SelectionChanged
        Dim precedent As PrecedentBase = SelectedPrecedent
        ' The formula selection is collapsed on every change, even when no row is chosen.
        UnHighlightFormulaPiece()
        If precedent Is Nothing Then Return
        ' Cells are highlighted only when the user setting is on and the precedent has a range.
        If mSmartDepsPrecs.HighlightSelectedPrecedentDependent AndAlso precedent.Range IsNot Nothing Then CellHighlighter.TryHighlightRange(precedent.Range)
    End Sub

    Protected Overrides Sub QAbtnOK_Click()
        Dim precedent As PrecedentBase = SelectedPrecedent
        ' With no usable selection, OK only closes the window.
        If precedent IsNot Nothing AndAlso precedent.Range IsNot Nothing Then SelectAndFocusOnRangeBehindSAWindow(precedent.Range, Me, False)
        Close()
    End Sub

    Protected Overrides Sub QAbtnCancel_Click()
        Close()
        ' Unlike the edit paths, Cancel passes no range to the rehide call.
        _hiddenTypeHelper.RehideUnhiddenItemsIfDesired()
    End Sub

    Protected Overrides Sub QAbtnEdit_Click()
        EditClick(QAdatagridTracedCells.SelectedIndex)
    End Sub

    Protected Overrides Sub QAbtnSettings_Click()
        ' The settings dialog gets this WPF window's native handle.
        mSmartDepsPrecs.ShowSmartAuditingSettings(New System.Windows.Interop.WindowInteropHelper(Me).Handle)
    End Sub

    Protected Overrides Sub QAdatagridTracedCells_MouseDoubleClick()
        EditCell()
    End Sub

    ''' <summary>
    ''' Opens the chosen precedent's formula for editing: an array function through its own edit, a
    ''' cell by going to it first.
    ''' </summary>
    Protected Overrides Sub EditCell()
        Dim precedent As PrecedentBase = SelectedPrecedent
        ' Function precedents are also PrecedentBase, so the TryCast below separates them out
        ' before the generic cell path.
        If precedent Is Nothing OrElse precedent.Range Is Nothing Then Return
        Dim functionPrecedent = TryCast(precedent, FunctionPrecedentBase)
        If functionPrecedent IsNot Nothing Then
            EditFunctionPrecedent(functionPrecedent)
            Return
        End If
        SelectAndFocusOnRangeBehindSAWindow(precedent.Range, Me, True)
        Close()
        _hiddenTypeHelper.RehideUnhiddenItemsIfDesired(precedent.Range)
        FormulaEditor.OpenFormulaEdit()
    End Sub

    Private Sub UnHighlightFormulaPiece()
        Try
            ' Selecting an empty span at the start of the document clears any visible highlight in
            ' the formula box.
            QAtxtFormula.Selection.Select(QAtxtFormula.Document.ContentStart, QAtxtFormula.Document.ContentStart)
        Catch ex As Exception
            Logger.LogError("Failed to select formula bar. ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The palette is shared by all instances, but each instance keeps its own index;
    ''' InitFormulaBar creates a new instance, so colours restart from the first entry for each
    ''' formula.
    ''' </summary>
    Private Class FormulaColors

        Private Shared _colorOptions() As SolidColorBrush = InitializeColors()
        Private _colorIndex As Integer = 0

        Private Shared Function InitializeColors() As SolidColorBrush()
            Dim _colorOptions() As SolidColorBrush

            ' The palette is picked once, when the class is first used, depending on the host's
            ' version.
            If DMVBLibB.VersionUtility.IsOffice2010(mDOM.HostApp.Version) Then
                _colorOptions = New SolidColorBrush() {
                       New SolidColorBrush(Color.FromRgb(0, 0, 255)),
                       New SolidColorBrush(Color.FromRgb(0, 128, 0)),
                       New SolidColorBrush(Color.FromRgb(153, 0, 204)),
                       New SolidColorBrush(Color.FromRgb(128, 0, 0)),
                       New SolidColorBrush(Color.FromRgb(0, 204, 51)),
                       New SolidColorBrush(Color.FromRgb(255, 102, 0)),
                       New SolidColorBrush(Color.FromRgb(204, 0, 153))
                   }
            Else
                _colorOptions = New SolidColorBrush() {
                       New SolidColorBrush(Color.FromRgb(50, 106, 199)),
                       New SolidColorBrush(Color.FromRgb(192, 53, 62)),
                       New SolidColorBrush(Color.FromRgb(129, 87, 181)),
                       New SolidColorBrush(Color.FromRgb(0, 124, 27)),
                       New SolidColorBrush(Color.FromRgb(176, 63, 126)),
                       New SolidColorBrush(Color.FromRgb(182, 73, 0)),
                       New SolidColorBrush(Color.FromRgb(38, 116, 141))
                   }
            End If

            For Each colorBrush As SolidColorBrush In _colorOptions
                ' Frozen brushes cannot be modified, so changing one Run cannot alter the shared
                ' palette.
                colorBrush.Freeze()
            Next

            Return _colorOptions
        End Function

        Public Function GetColor() As SolidColorBrush

            Dim colorBrush As SolidColorBrush = _colorOptions(_colorIndex)
            ' The index wraps: with 7 entries, index 6 returns to 0, so the eighth distinct piece
            ' reuses the first colour.
            _colorIndex = (_colorIndex + 1) Mod _colorOptions.Count

            Return colorBrush
        End Function
    End Class
End Class
End Namespace
