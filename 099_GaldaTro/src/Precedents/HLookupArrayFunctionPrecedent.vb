' Rewrites an HLOOKUP call as an equivalent INDEX/MATCH formula string that resolves to an
' addressable cell. The table argument is resolved through the proxy so that its full external
' address and its first row's address can be written into the new formula.
Imports System.Reflection
Imports Microsoft.Office.Interop.Excel
Imports EvtaTra.Utilities
Imports EvtaTra.Utilities.ExtensionMethods
Imports GaldaTro.iFormula

Namespace Precedents
Public Class HLookupArrayFunctionPrecedent
    Inherits FunctionPrecedentBase

    Friend Sub New(functionPieces As IEnumerable(Of FmlaPiece), hostApp As ExcelApplicationProxy)
        MyBase.New(functionPieces, hostApp)
    End Sub

    Protected Overrides Function DeriveCellAddressableFunction(originalFunction As IEnumerable(Of FmlaPiece)) As String
        Dim parameterStrings As String() = FunctionPiecesToParameterStrings(originalFunction, True)
        Dim listSeparator As String = ApplicationProxy.International(XlApplicationInternational.xlListSeparator)
        Dim lookupValue As String = parameterStrings(0)
        Dim tableRange As Range = ApplicationProxy.[Range](parameterStrings(1))
        Dim lookupColumnName As String = parameterStrings(2)
        Dim firstRowOfTable As Range = tableRange.Rows(1)
        ' HLOOKUP's default approximate lookup corresponds to MATCH type 1; only an explicit FALSE
        ' (any case) or 0 in the fourth argument switches to exact match 0.
        Dim matchType As Integer = 1

        If parameterStrings.Length > 3 Then
            Dim matchTypeParamText = parameterStrings(3).Trim()

            If matchTypeParamText.EqualsIgnoreCase("false") OrElse matchTypeParamText.Equals("0") Then
                matchType = 0
            End If
        End If

        ' Example with "," as separator: HLOOKUP(5, A1:D3, 2, FALSE) becomes INDEX(<external
        ' address of A1:D3>, 2, MATCH(5, <external address of A1:D1>, 0)), so MATCH finds the
        ' column within the first row and INDEX takes that column in the given row.
        Return $"INDEX({tableRange.Address(Missing.Value, Missing.Value, XlReferenceStyle.xlA1, True)}{listSeparator} {lookupColumnName}{listSeparator} MATCH({lookupValue}{listSeparator} {firstRowOfTable.Address(Missing.Value, Missing.Value, XlReferenceStyle.xlA1, True)}{listSeparator} {matchType}))"
    End Function
End Class
End Namespace
