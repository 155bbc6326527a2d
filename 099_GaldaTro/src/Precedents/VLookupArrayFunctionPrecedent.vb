Imports GaldaTro.iFormula
Imports EvtaTra.Utilities
Imports EvtaTra.Utilities.ExtensionMethods
Imports Excel = Microsoft.Office.Interop.Excel

Namespace Precedents
Public Class VLookupArrayFunctionPrecedent
    Inherits FunctionPrecedentBase

#Region "Constructors"
    Friend Sub New(formulaPieces As IEnumerable(Of iFormula.FmlaPiece), ByVal hostApp As ExcelApplicationProxy)
        MyBase.New(formulaPieces, hostApp)
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Rewrites VLOOKUP(v, table, col[, exact]) as INDEX(table, MATCH(v, first column of table, 0
    ''' or 1), col), e.g. VLOOKUP(A1, B2:D9, 3, FALSE) becomes INDEX(B2:D9, MATCH(A1, B2:B9, 0), 3),
    ''' with external addresses.
    ''' </summary>
    Protected Overrides Function DeriveCellAddressableFunction(ByVal originalFunction As IEnumerable(Of FmlaPiece)) As String
        'VLOOKUP precedent can be derived from the VLOOKUP function + the INDEX function
        '=INDEX(<lookup range>, MATCH(<lookup value>, <lookup range column 1>), <column index>))

        'Get the function parameters as strings
        Dim VLookupParameters As String() = iFormula.FunctionPiecesToParameterStrings(originalFunction, True)

        'The first two parameters of the VLOOKUP are used in the MATCH
        Dim ListSeparator As String = ApplicationProxy.International(Excel.XlApplicationInternational.xlListSeparator)
        Dim MatchLookupValue As String = VLookupParameters(0)
        ' The table argument must be text ApplicationProxy.Range can resolve. This runs inside the
        ' constructor, so an unresolvable table, or fewer than three parameters, throws out to
        ' CreateFunctionPrecedent, which logs it and returns Nothing.
        Dim MatchLookupRange As Excel.Range = ApplicationProxy.Range(VLookupParameters(1))
        Dim ColumnIndexArg As String = VLookupParameters(2)

        'Get the first column of the lookup range
        Dim LookupRangeColumn1 As Excel.Range = MatchLookupRange.Columns(1)

        'Default the 4th argument to 1.
        Dim IsSortedSearch As Integer = 1

        'if the 4th parameter was supplied, and it happens to be FALSE or 0, then
        'specify the 4th argument to MATCH as 0
        If VLookupParameters.Length() > 3 Then
            Dim FourthArg As String = VLookupParameters(3).Trim()
            ' Only a literal FALSE (any case) or 0 selects exact match. Any other text, including
            ' a cell reference or expression that evaluates to FALSE, keeps 1.
            If FourthArg.EqualsIgnoreCase("false") OrElse FourthArg.Equals("0") Then
                IsSortedSearch = 0
            End If
        End If

        'return the function with cell addresses (in terms of INDEX/MATCH)
        Return String.Format("INDEX({0}{1} MATCH({2}{3} {4}{5} {6}){7} {8})", _
                             MatchLookupRange.Address(External:=True), ListSeparator, _
                             MatchLookupValue, ListSeparator, _
                             LookupRangeColumn1.Address(External:=True), ListSeparator, _
                             IsSortedSearch, ListSeparator, _
                             ColumnIndexArg)

    End Function
#End Region
End Class
End Namespace
