' Moves Excel range formatting and per-cell property arrays between this .NET layer and a native
' layer. It packs inputs into a CoiEvent, submits it through mDOM.DMCoiCom under its ActionID, and
' reads results back from properties on the same event object. Property-array reads and writes try
' the native path first. When that path throws, returns no array or reports no success, and
' fallbackToDotNet is set, the work is repeated cell by cell through Excel interop. Each public
' entry point reads the active workbook only to log its name, then releases it; range and cell COM
' objects taken in the interop paths are released as each is finished.
Imports EvtaTra.Utilities
Imports DMUtilities
Imports DMUtilities.ExcelAccess
Imports DMUtilities.ExcelAccess.Base
Imports DMUtilities.ExcelAccess.ExcelCpp

Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' A utility class to help interact with the ExcelRangeFormatHelper class that is defined in the native (C++) layer.
''' </summary>
Public Class ExcelRangeFormatHelper

#Region "Fields"

    ''' <summary>
    ''' Key under which the native side returns a serialized format on a get and reads one on a set.
    ''' </summary>
    Private Const RangeFormatKey As String = "RANGE_FORMAT"
    Private Const GetRangeFormatActionId As String = "DMNative.GetExcelRangeFormat"
    Private Const SetRangeFormatActionId As String = "DMNative.SetExcelRangeFormat"

    ''' <summary>
    ''' These action IDs pick the native handler for per-cell property arrays; RANGE_ARRAY carries
    ''' the array out on a get and in on a set.
    ''' </summary>
    Private Const GetRangePropertyCollectionActionId As String = "DMNative.GetExcelRangeProperty"
    Private Const SetRangePropertyCollectionActionId As String = "DMNative.SetExcelRangeProperty"

    ''' <summary>
    ''' Key carrying which property the array operation concerns, as an ExcelPropertyArrayOperation
    ''' value.
    ''' </summary>
    Private Const RangePropertyTypeKey As String = "OPERATION_TO_PERFORM"
    Private Const RangePropertyValueKey As String = "RANGE_ARRAY"
    Private Const AddressKey As String = "ADDRESS"

    Private Const UseFormula2PropertiesKey As String = "USE_FORMULA2_PROPERTIES"
    Private Const RangeFormatFilterKey As String = "RANGE_FORMAT_FILTER"

    ''' <summary>
    ''' Only the setter reads this flag; the getter judges success by whether an array came back.
    ''' </summary>
    Private Const OperationSucceededFlagKey As String = "SUCCEEDED"

    ''' <summary>
    ''' Public and shared so other classes create events with the same ProgID, as
    ''' FdsFormulaRecalcDisabler does.
    ''' </summary>
    Public Shared CoiEventProgId As String = "CoiEvent.CoiEventImpl"

#End Region

#Region "Methods"


#Region "Get Excel Format"

    ''' <summary>
    ''' Fills one event with the address, the Formula2 flag and the serialized filter, submits it,
    ''' then parses the array left under RANGE_FORMAT. Any failure, including a result that is not
    ''' an Object array, is logged and becomes Nothing, so callers must check for Nothing.
    ''' </summary>
    Private Shared Function GetExcelRangeFormatNative(address As String, useFormula2Properties As Boolean, rangeFormatFilter As RangeFormatFilter) As IExcelRangeFormat
        Try
            Dim coiEvent As BelreVo.Interop.CoiDirector.ICoiEvent = CreateObject(CoiEventProgId)
            coiEvent.ActionID = GetRangeFormatActionId
            coiEvent.SetProperty(AddressKey, address)
            coiEvent.SetProperty(UseFormula2PropertiesKey, useFormula2Properties)
            coiEvent.SetProperty(RangeFormatFilterKey, rangeFormatFilter.ToVariantObject)

            ' The output is read back from this same event object straight after submitting, so
            ' inputs and outputs travel in one event.
            mDOM.DMCoiCom.SubmitGeneralEvent(mDOM.HostApp, coiEvent.ActionID, coiEvent)

            Return ExcelRangeFormatCpp.Parse(CType(coiEvent.GetProperty(RangeFormatKey), Object()))
        Catch ex As Exception
            Logger.LogError("Failed to obtain range format from Native (C++) layer")
            Return Nothing
        End Try
    End Function

#End Region

#Region "Get Excel Range Property Collection"
    ''' <summary>
    ''' Attempts get Excel Range Property collection. Tries to use the native Excel APIs as much as possible. 
    ''' Defaults back to DotNet Interop levels if 1) Fallback flag is enabled 2) An error occurred on native side.
    ''' </summary>
    ''' <param name="address">Range address</param>
    ''' <param name="propertyType">Excel property type </param>
    ''' <param name="fallbackToDotNet">Flag to determine whether to Utilize Dot Net Layer</param>
    Public Shared Function GetExcelRangePropertyCollection(address As String, propertyType As BelreVo.Interop.DMNative.ExcelPropertyArrayOperation, Optional fallbackToDotNet As Boolean = True) As Object()
        Dim propertyCollection As Object()
        Dim nativeException As Exception = Nothing

        Dim excelWorkbook As Excel.Workbook

        ' Native exceptions are caught here rather than propagated so that the interop fallback
        ' below can still run.
        Try
            excelWorkbook = mDOM.HostApp.ActiveWorkbook

            Logger.LogDebug($"Getting range format: [{propertyType.ToString}] for address: {address} on workbook: {excelWorkbook.Name}")

            propertyCollection = GetRangePropertyCollectionNative(address, propertyType)
        Catch ex As Exception
            nativeException = ex
            propertyCollection = Nothing

            ' With fallback on, no warning is written here; the native exception is kept and
            ' logged together with the fallback outcome instead.
            If Not fallbackToDotNet Then
                Logger.LogWarning($"Failed to get format: [{propertyType.ToString}] through native layer.", ex)
            End If
        End Try

        ' The fallback also runs when the native call returns Nothing without throwing. If the
        ' fallback fails as well, the method returns Nothing.
        If propertyCollection Is Nothing AndAlso fallbackToDotNet Then
            Try
                propertyCollection = GetRangePropertyCollectionDotNet(address, propertyType)
                Logger.LogError($"Failed to get format: [{propertyType.ToString}] through DMNative but succeeded by using interop layer.", nativeException)
            Catch ex As Exception
                Logger.LogDebug($"Failed to get format: [{propertyType.ToString}] through Interop fallback.", ex)
            End Try
        End If

        ' Released on every path; the workbook was fetched only for the debug message.
        ComObjectReleaser.ReleaseIfNotNull(excelWorkbook)

        Return propertyCollection

    End Function

    ''' <summary>
    ''' The enum is passed as it is under OPERATION_TO_PERFORM, while the setter converts it with
    ''' CInt first. A missing or non-array result makes the CType throw, which the caller treats as
    ''' a native failure.
    ''' </summary>
    Private Shared Function GetRangePropertyCollectionNative(address As String, propertyType As BelreVo.Interop.DMNative.ExcelPropertyArrayOperation) As Object()
        Dim coiEvent As BelreVo.Interop.CoiDirector.ICoiEvent
        coiEvent = CreateObject(CoiEventProgId)
        coiEvent.ActionID = GetRangePropertyCollectionActionId
        coiEvent.SetProperty(AddressKey, address)
        coiEvent.SetProperty(RangePropertyTypeKey, propertyType)
        mDOM.DMCoiCom.SubmitGeneralEvent(mDOM.HostApp, coiEvent.ActionID, coiEvent)

        Return CType(coiEvent.GetProperty(RangePropertyValueKey), Object())

    End Function

    ''' <summary>
    ''' Builds one slot per cell in the order Range.Item walks a single-area range. For A1:B2, index
    ''' 1 is A1, 2 is B1, 3 is A2 and 4 is B2, landing in slots 0 to 3.
    ''' </summary>
    Private Shared Function GetRangePropertyCollectionDotNet(address As String, propertyType As BelreVo.Interop.DMNative.ExcelPropertyArrayOperation) As Object()
        Dim excelRange As Excel.Range = mDOM.HostApp.Range(address)
        Dim propertyCount As Integer = excelRange.Count
        ' The bound is an upper index, not a length; for A1:B2 Count is 4, the array has slots
        ' 0 to 3, and cells fill 0 to 3.
        Dim propertyCollection(propertyCount - 1) As Object
        Dim cellIndex As Integer
        Dim cellCount As Integer = excelRange.Cells.Count
        Dim propertyValue As Object
        Dim excelCell As Excel.Range

        For cellIndex = 1 To cellCount
            Try
                excelCell = excelRange.Item(cellIndex)
                ' Operation codes are compared by number: 3 reads font colour, 2 reads HasFormula,
                ' 1 stores True when the cell has no value, and 7 stores Nothing.
                Select Case propertyType
                    Case 3 'fontColor
                        propertyValue = excelCell.Font.Color
                    Case 2 'hasFormula
                        propertyValue = excelCell.HasFormula
                    Case 1 'HasValue vs NoValue
                        propertyValue = IsNothing(excelCell.Value)
                    Case 7
                        propertyValue = Nothing
                End Select
                propertyCollection(cellIndex - 1) = propertyValue
            Catch ex As Exception
                ' A failing cell leaves its slot as Nothing, and the loop goes on to the remaining
                ' cells.
                Logger.LogDebug($"Failed to get range property {propertyType} from cell index {cellIndex} of range {address}")
            Finally
                ' Each cell COM object is released on every iteration, whether or not the read
                ' succeeded.
                ComObjectReleaser.ReleaseIfNotNull(excelCell)
                excelCell = Nothing
            End Try
        Next

        ComObjectReleaser.ReleaseIfNotNull(excelRange)
        Return propertyCollection
    End Function

    ''' <summary>
    ''' Reads a product registry string through oDMVBLib and converts it to Boolean. Any failure,
    ''' including text other than "True" or "False", gives False.
    ''' </summary>
    Private Shared Function GetRegValue(ByVal vSetting As String) As Boolean
        Dim rtnVal As Boolean
        Try
            rtnVal = Convert.ToBoolean(mDOM.oDMVBLib.iProduct.DMProductGetRegKeyValueStr(vSetting, False, mDOM.oDMVBLib.iConst.dmProductCodeNamesAutoColor, -2147483646))
        Catch ex As Exception
            rtnVal = False
        End Try

        Return rtnVal
    End Function

#End Region

#Region "Set Excel Range Property Collection"
    ''' <summary>
    ''' Sends the address, the operation code as an Integer and the value array, then returns the
    ''' native SUCCEEDED flag, implicitly converted to Boolean.
    ''' </summary>
    Private Shared Function SetExcelRangePropertyCollectionNative(address As String, propertyType As BelreVo.Interop.DMNative.ExcelPropertyArrayOperation, propertyValueCollection As Object()) As Boolean
        Dim coiEvent As BelreVo.Interop.CoiDirector.ICoiEvent
        coiEvent = CreateObject(CoiEventProgId)
        coiEvent.ActionID = SetRangePropertyCollectionActionId
        coiEvent.SetProperty(AddressKey, address)
        coiEvent.SetProperty(RangePropertyTypeKey, CInt(propertyType))
        coiEvent.SetProperty(RangePropertyValueKey, propertyValueCollection)
        mDOM.DMCoiCom.SubmitGeneralEvent(mDOM.HostApp, coiEvent.ActionID, coiEvent)
        Return coiEvent.GetProperty(OperationSucceededFlagKey)
    End Function

    ''' <summary>
    ''' Only operation 3, font colour, is written; other codes leave every cell unchanged. Values
    ''' are taken in Range.Item order, so element 0 goes to the first cell, and each value is passed
    ''' through CInt.
    ''' </summary>
    Private Shared Sub SetExcelRangePropertyCollectionDotNet(address As String, propertyType As BelreVo.Interop.DMNative.ExcelPropertyArrayOperation, propertyValueCollection As Object())
        Dim excelRange As Excel.Range = mDOM.HostApp.Range(address)
        Dim cellCount As Integer = excelRange.Cells.Count
        Dim excelCell As Excel.Range

        For cellIndex As Integer = 1 To cellCount
            Try
                excelCell = excelRange.Item(cellIndex)
                Select Case propertyType
                    Case 3 'fontColor
                        excelCell.Font.Color = CInt(propertyValueCollection(cellIndex - 1))
                End Select
            Catch ex As Exception
                ' A cell whose value is missing or cannot convert to Integer is logged and
                ' skipped; later cells are still written.
                Logger.LogDebug($"Failed to get range property {propertyType} from cell index {cellIndex} of range {address}")
            Finally
                ComObjectReleaser.ReleaseIfNotNull(excelCell)
                excelCell = Nothing
            End Try
        Next

        ComObjectReleaser.ReleaseIfNotNull(excelRange)
    End Sub

#End Region

    ''' <summary>
    ''' Given a range address, will attempt to set the propery using the low level excel APIs as much as possible.
    ''' Defaults to use Visual Basic layer when the native object call fails and fallback flag is enabled.
    ''' </summary>
    ''' <param name="address">Range address</param>
    ''' <param name="propertyType">Excel Property Array Operation</param>
    ''' <param name="propertyValue">Property values to set, one per cell</param>
    ''' <param name="fallbackToDotNet">Utilize Dot Net Framework</param>
    ''' <remarks></remarks>
    Public Shared Sub SetExcelRangePropertyCollection(address As String, propertyType As BelreVo.Interop.DMNative.ExcelPropertyArrayOperation, propertyValue As Object(), Optional fallbackToDotNet As Boolean = True)
        Dim excelWorkbook As Excel.Workbook

        ' Starts False so that an exception from the native call counts as failure and leads to
        ' the fallback.
        Dim operationSucceeded As Boolean = False
        Dim nativeException As Exception = Nothing
        Try
            excelWorkbook = mDOM.HostApp.ActiveWorkbook

            Logger.LogDebug($"Setting range format: [{propertyType.ToString}] for address: {address} on workbook: {excelWorkbook.Name}")

            operationSucceeded = SetExcelRangePropertyCollectionNative(address,
                                                                        propertyType,
                                                                        propertyValue)
        Catch ex As Exception
            nativeException = ex
            If Not fallbackToDotNet Then
                Logger.LogWarning($"Failed to set format: [{propertyType.ToString}] through DMNative.")
            End If
        End Try

        ' The interop path runs when the native call threw or returned a False SUCCEEDED flag.
        ' With fallback off, a failure is logged only when it was an exception.
        If Not operationSucceeded Then
            If fallbackToDotNet Then
                Try
                    SetExcelRangePropertyCollectionDotNet(address,
                                                            propertyType,
                                                            propertyValue)
                    Logger.LogError($"Failed to set format: [{propertyType.ToString}] for through DMNative but succeeded by using interop layer.", nativeException)
                Catch ex As Exception
                    Logger.LogDebug($"Failed to set format: [{propertyType.ToString}] through Interop layer.", ex)
                End Try
            End If
        End If
        ComObjectReleaser.ReleaseIfNotNull(excelWorkbook)
    End Sub


#Region "Set Excel Format"
    ''' <summary>
    ''' Given a ExcelRangeFormatCpp object, will attempt to set the range format to have the same properties at the address
    ''' </summary>
    ''' <param name="format">Excel range format</param>
    ''' <remarks></remarks>
    Public Shared Sub SetExcelRangeFormat(format As ExcelRangeFormatCpp)
        ' Serializes the format and submits it under RANGE_FORMAT. Nothing is returned and there
        ' is no interop fallback, so a failure is only logged.
        Dim excelWorkbook As Excel.Workbook
        Try
            excelWorkbook = mDOM.HostApp.ActiveWorkbook

            Logger.LogDebug($"Setting range format for address: {format.Address} on workbook: {excelWorkbook.Name}")

            Dim coiEvent As BelreVo.Interop.CoiDirector.ICoiEvent = CreateObject(CoiEventProgId)
            coiEvent.ActionID = SetRangeFormatActionId
            Dim variantFormat As Array
            'if this is only for one cell, get the first item of the array and set that to the variant array,
            'the c++ side does not accept arrays with a boundary of 0 to 0
            If Not format.Cells Is Nothing AndAlso format.Cells.Count = 1 Then
                variantFormat = CType(format(1), ExcelRangeFormatCpp).ToVariantArray()
            Else
                ' For several cells, or when Cells is Nothing, the whole format object is
                ' serialized through its ArraySerializableBase form.
                variantFormat = CType(format, ArraySerializableBase).ToVariantArray()
            End If
            coiEvent.SetProperty(RangeFormatKey, variantFormat)

            mDOM.DMCoiCom.SubmitGeneralEvent(mDOM.HostApp, coiEvent.ActionID, coiEvent)
        Catch ex As Exception
            Logger.LogError("Failed to set range format for " & format.Address, ex)
        End Try

        ComObjectReleaser.ReleaseIfNotNull(excelWorkbook)
    End Sub
#End Region

#End Region

End Class
