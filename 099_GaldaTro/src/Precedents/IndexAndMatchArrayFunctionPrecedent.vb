Imports GaldaTro.iFormula

Namespace Precedents
Public Class IndexAndMatchArrayFunctionPrecedent
    Inherits FunctionPrecedentBase

    Friend Sub New(formulaPieces As IEnumerable(Of FmlaPiece), hostApp As ExcelApplicationProxy)
        ' Adds no state of its own; everything it uses comes from the base class.
        MyBase.New(formulaPieces, hostApp)

        'Since the function has already been evaluated, we can assume that no other array formulas are present within this formula
        'Otherwise, we would need to worry about whether the function applies to the array returned by the nested array formula or if the
        'function will be applied to each element of the array returned by the nested array formula, and that alone makes it too difficult to pursue

    End Sub

End Class
End Namespace
