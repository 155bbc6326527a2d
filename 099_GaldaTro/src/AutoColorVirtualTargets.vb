Imports BelreVo.Interop.CoiDirector
Imports BelreVo.Interop.DMNative
Imports BelreVo.Utilities.Office.Excel

''' <summary>
''' Given a range address, encapsulates the AutoColorVirtualTarget for each cell within.
''' </summary>
Public Class AutoColorVirtualTargets
#Region " Member Variables "

    Private ReadOnly _address As String
    Private ReadOnly _virtualCells() As AutoColorVirtualTarget

#End Region 'Member Variables

#Region " Constructor "

    ''' <summary>
    ''' Given a cell address or named range, this gets the Excel range object
    ''' and creates auto color virtual targets for each cell in the range.
    ''' </summary>
    ''' <param name="address">The cell address or named range.</param>
    Public Sub New(address As String)
        Me._address = address

        Dim range As Microsoft.Office.Interop.Excel.Range
        Try
            range = mDOM.HostApp.Range(address)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError("Failed to obtain range object at address: " & address, ex)
            ' The error is logged and rethrown, so no object is built without a range.
            Throw
        End Try

        Dim rangeFormulas As DMUtilities.ExcelAccess.Formulas
        If DMUtilities.ExcelUtils.IsDynamicArrayAware Then
            rangeFormulas = New DMUtilities.ExcelAccess.Formulas(range, FormulaProperty.formulaR1C1FromArray)
        Else
            rangeFormulas = New DMUtilities.ExcelAccess.Formulas(range)
        End If

        Dim lFontColor As Object() = ExcelRangeFormatHelper.GetExcelRangePropertyCollection(address, ExcelPropertyArrayOperation.colorFont, True)
        Dim lIsDataVariable As Object() = ExcelRangeFormatHelper.GetExcelRangePropertyCollection(address, ExcelPropertyArrayOperation.globalAutoColorProtect, True)
        Dim lIsDataVariableInput As Object() = ExcelRangeFormatHelper.GetExcelRangePropertyCollection(address, ExcelPropertyArrayOperation.globalAutoColorProtectInput, True)
        Dim lIsLinkedInput As Object() = ExcelRangeFormatHelper.GetExcelRangePropertyCollection(address, ExcelPropertyArrayOperation.globalAutoColorLinkedInputs, True)

        ' Cells are matched by position: property array i, formula i and range.Item(i + 1) must
        ' all describe the same cell. Range.Item is 1-based.
        ReDim _virtualCells(range.Count - 1)

        For i As Integer = 0 To Me._virtualCells.Length - 1
            Dim formula As RangeFormula = rangeFormulas(i)

            Dim currentFontColor As Integer = 0
            ' When a value is Nothing, DBNull or cannot be converted, the default stays: colour 0
            ' and False for the flags.
            TrySetVariant(currentFontColor, lFontColor(i))

            Dim isDataVariable As Boolean = False
            TrySetVariant(isDataVariable, lIsDataVariable(i))

            Dim isDataVariableInput As Boolean = False
            TrySetVariant(isDataVariableInput, lIsDataVariableInput(i))

            Dim isLinkedInput As Boolean = False
            TrySetVariant(isLinkedInput, lIsLinkedInput(i))

            _virtualCells(i) = New AutoColorVirtualTarget(formula,
                                                          isDataVariableInput,
                                                          isLinkedInput,
                                                          currentFontColor,
                                                          isDataVariable,
                                                          CType(range.Item(i + 1), Microsoft.Office.Interop.Excel.Range))
        Next
    End Sub

    Private Shared Function TrySetVariant(Of T)(ByRef result As T, source As Object)
        Try
            If source Is Nothing OrElse IsDBNull(source) Then
                Return False
            End If

            result = CType(source, T)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogDebug("Failed to set variant", ex)
            Return False
        End Try
    End Function

#End Region 'Constructor

#Region " Public Interface "

    ''' <summary>
    ''' Given a cell index, returns the virtual auto color target associated with that cell.
    ''' </summary>
    ''' <param name="index">The index of the cell within the range.</param>
    ''' <returns>The AutoColorTarget at a specific point.</returns>
    Default Public ReadOnly Property Item(index As Integer) As AutoColorTarget
        Get
            Try
                ' The index is 1-based, so index 1 returns the first cell. An out-of-range index
                ' is logged and returns Nothing.
                Return Me._virtualCells(index - 1)
            Catch ex As Exception
                EvtaTra.Utilities.Logger.LogError(ex)
                Return Nothing
            End Try
        End Get
    End Property

#End Region 'Public Interface

#Region " Color Application "

    ''' <summary>
    ''' Paint the font colors of the virtual cells.
    ''' </summary>
    Public Sub ApplyFontColors()
        Try
            ' Every cell's current FontColor is collected in range order and written back in a
            ' single call over the whole address.
            Dim originalFontColors(Me._virtualCells.Length - 1) As Object
            For i = 0 To originalFontColors.Length - 1
                originalFontColors(i) = Me._virtualCells(i).FontColor
            Next

            ExcelRangeFormatHelper.SetExcelRangePropertyCollection(_address, ExcelPropertyArrayOperation.colorFont, originalFontColors, True)

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

#End Region 'Color Application

End Class
