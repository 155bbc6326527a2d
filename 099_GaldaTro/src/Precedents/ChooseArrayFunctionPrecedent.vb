' Finds the range that a CHOOSE call picks by evaluating the call text through the application
' proxy. If that gives no Range, it falls back to the base class's address-based lookup.
Imports EvtaTra.Utilities
Imports Excel = Microsoft.Office.Interop.Excel

Namespace Precedents
Public Class ChooseArrayFunctionPrecedent
    Inherits FunctionPrecedentBase

#Region "Constructors"
	Friend Sub New(formulaPieces As IEnumerable(Of iFormula.FmlaPiece), hostApp As Excel.Application)
		Me.New(formulaPieces, New ExcelApplicationProxy(hostApp))
	End Sub

	Friend Sub New(formulaPieces As IEnumerable(Of iFormula.FmlaPiece), ByVal hostApp As ExcelApplicationProxy)
		MyBase.New(formulaPieces, hostApp)
	End Sub
#End Region

#Region "Methods"
    Protected Overrides Function GetPrecedent() As Excel.Range
        Try
            ' TryCast gives Nothing when Evaluate returns a plain value instead of a Range. An
            ' exception is logged and swallowed. Either way control reaches the fallback.
            Dim ChooseResult As Excel.Range = TryCast(ApplicationProxy.Evaluate(FunctionCall), Excel.Range)
            If ChooseResult IsNot Nothing Then
                Return ChooseResult
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        Return MyBase.GetPrecedent()
    End Function
#End Region
End Class
End Namespace
