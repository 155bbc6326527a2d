' Resolves an OFFSET call by evaluating the whole function call text through the application
' proxy. A result that is not a Range makes DirectCast throw; that error is logged and gives
' Nothing, as does any failure of Evaluate.
Imports Microsoft.Office.Interop.Excel
Imports EvtaTra.Utilities
Imports GaldaTro.iFormula

Namespace Precedents
Public Class OffsetArrayFunctionPrecedent
    Inherits FunctionPrecedentBase

    Public Sub New(formulaPieces As IEnumerable(Of FmlaPiece))
        Me.New(formulaPieces, New ExcelApplicationProxy(HostApp))
    End Sub

    Friend Sub New(formula As IEnumerable(Of FmlaPiece), hostApp As ExcelApplicationProxy)
        MyBase.New(formula, hostApp)
    End Sub

    Protected Overrides Function GetPrecedent() As Range
        Try
            Return DirectCast(Me.ApplicationProxy.Evaluate(FunctionCall), Range)
        Catch ex As Exception
            Logger.LogError($"Error while trying to create Range for {FunctionCall}", ex)
        End Try

        Return Nothing
    End Function

End Class
End Namespace
