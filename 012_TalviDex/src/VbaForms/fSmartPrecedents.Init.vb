Imports GaldaTro.iFormula
Imports GaldaTro.Precedents
Imports Excel = Microsoft.Office.Interop.Excel

Namespace VbaForms
Partial Public Class fSmartPrecedents

    ''' <summary>
    ''' Fills the form from the origin cell's formula: its formula bar with the references coloured,
    ''' and the traced cells, the referenced ranges first and then the lookup functions' precedents,
    ''' in the order SelectedPrecedent reads them.
    ''' </summary>
    Public Sub Init(originCell As Excel.Range)
        Dim formula As String = CStr(originCell.Formula)
        Dim pieces() As FmlaPiece = Nothing
        GaldaTro.iFormula.ParseCellFormula(formula, pieces, False, False)
        Dim ranges As New Collection, rangePieces As New Collection
        For Each precedent In mSmartCommands.PrecedentRanges(originCell, pieces)
            ranges.Add(precedent.Value)
            rangePieces.Add(precedent.Key)
            _precedents.Add(New RangePrecedent(precedent.Value))
        Next
        InitFormulaBar(formula, ranges, rangePieces, pieces, originCell)
        InitArrayFunctionPrecedents(pieces)
        QAdatagridTracedCells.ItemsSource = _precedents.Concat(_arrayFunctions).Select(Function(p) New CellModel(p.Address, p.FullAddress, CStr(p.Value))).ToList()
    End Sub

End Class
End Namespace
