Imports EvtaTra
Imports EvtaTra.Utilities
Imports BelreVo.Interop.CoiDirector

''' <summary>
''' Switches FDS auto-color caching on while in use; on disposal switches it off again
''' and recalculates the range when manual calculation mode is used.
''' </summary>
Public Class FdsFormulaRecalcDisabler
    Inherits DisposableBase

    Private ReadOnly _coiDir As ICoiDirectorInternal
    Private ReadOnly _coiEvent As ICoiEvent
    Private Const PARAMETERS_TAG As String = "PARAMETERS"
    Private ReadOnly _manualMode As Boolean

    Private ReadOnly _range As Microsoft.Office.Interop.Excel.Range

    ''' <summary>
    ''' Tells the director's FDS formulas to cache their auto colours while the range's formulas
    ''' are set (LEO.Macro SET_AUTOCOLORCACHING); in manual calculation the range is calculated when
    ''' done.
    ''' </summary>
    Public Sub New(calculationMode As Microsoft.Office.Interop.Excel.XlCalculation, range As Microsoft.Office.Interop.Excel.Range)
        _manualMode = (calculationMode = Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationManual)
        _range = range
        Try
            _coiDir = CType(CreateObject("BelreVo.CoiDirector"), ICoiDirectorInternal)
            _coiEvent = CType(CreateObject(ExcelRangeFormatHelper.CoiEventProgId), ICoiEvent)
        Catch ex As Exception
            Logger.LogError(ex)
            Return
        End Try
        PostCacheEvent()
    End Sub

    ''' <summary>
    ''' NAME and ActionID are set once here; disposal reuses the same event and changes only
    ''' PARAMETERS.
    ''' </summary>
    Private Sub PostCacheEvent()

        Try
            _coiEvent.SetProperty("NAME", "SET_AUTOCOLORCACHING")
            _coiEvent.SetProperty(PARAMETERS_TAG, True)
            _coiEvent.ActionID = "LEO.Macro"
            _coiDir.PostCoiEvent(_coiEvent)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub

    Protected Overrides Sub OnDispose()
        Try
            ' If either is missing, caching is not switched off and no recalculation happens.
            If _coiDir Is Nothing OrElse _coiEvent Is Nothing Then Return

            _coiEvent.SetProperty(PARAMETERS_TAG, False)
            _coiDir.PostCoiEvent(_coiEvent)

            ' Runs only in manual calculation mode, and only after the caching-off event has
            ' been posted.
            If _manualMode Then _range.Calculate()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub
End Class
