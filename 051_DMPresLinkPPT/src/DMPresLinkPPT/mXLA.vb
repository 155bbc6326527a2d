Option Strict Off
Imports DMPresLinkPPT.mDOM
Imports DMPresLinkPPT.mXL
Imports EvtaTra


Namespace DMPresLinkPPT
Module mXLA

    Private Const kMODULE_NAME As String = "PresLinkPPT.mXLA."

    Private gOpenXL As Object
    Private gXLQueried As Boolean
    Public LastXLErrMsg As String
    Public LastXLErrLocateResult As Integer

    '*** environment properties

    Private Property _gOpenXL() As Object
        Get
            Return gOpenXL
        End Get
        Set(ByVal Value As Object)
            gOpenXL = Value
        End Set
    End Property

    '*** exported methods

    Public Function ActivateOpenShape(ByVal vWkbName As String, ByVal vSheetLevelAddr As String, ByVal vPath As String, ByVal vFileID As String) As Boolean
        ' Exceptions are logged and reported as False, so callers cannot tell an error from a
        ' plain refusal.
        Try

            ActivateOpenShape = CallXL.ActivateOpenShape(vWkbName, vSheetLevelAddr, vPath, vFileID)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            ActivateOpenShape = False
        End Try
    End Function

    Public Function ApplyStdChartFormat(ByRef rTo As Microsoft.Office.Interop.PowerPoint.Shape, ByVal vChartName As String) As Boolean
        ' ExcelStatus provides the Excel application reference and is disposed once the helper
        ' returns.
        Using ExcelStatus As New ExcelStatus
            ApplyStdChartFormat = ApplyStdChartFormatHelper(ExcelStatus.ExcelAppReference, rTo, vChartName)
        End Using
    End Function
    Public Sub CopyColorsAndStylesFromBookXLT(ByVal vPres As Microsoft.Office.Interop.PowerPoint.Presentation)
        Using ExcelStatus As New ExcelStatus
            CopyColorsAndStylesFromBookXLTHelper(ExcelStatus.ExcelAppReference, vPres)
        End Using
    End Sub

    ''' <summary>
    ''' ExcelStatus only decides whether linking is possible and is disposed before CallXL runs.
    ''' When linking is not possible, the locate result is returned in place of the test result.
    ''' </summary>
    Public Function TestImportTableFromXLAsPicture() As Integer
        Using ExcelStatus As New ExcelStatus
            If Not ExcelStatus.CanLinkToExcel Then
                Return ExcelStatus.LocateResult
            End If
        End Using
        Return CallXL.TestImportTableAsPicture

    End Function
    Public Function TestImportTableFromXLAsPptTable() As Integer
        Using ExcelStatus As New ExcelStatus
            If Not ExcelStatus.CanLinkToExcel Then
                Return ExcelStatus.LocateResult
            End If
        End Using
        Return CallXL.TestImportTableAsPptTable
    End Function
    Public Function TestImportCellFromXLAsText() As Integer
        Using ExcelStatus As New ExcelStatus
            If Not ExcelStatus.CanLinkToExcel Then
                Return ExcelStatus.LocateResult
            End If
        End Using
        Return CallXL.TestImportCellAsText

    End Function

    Public Sub ClearRedoStack()

        ' Failures are logged and swallowed, so clearing the redo stack never raises to the
        ' caller.
        Try
            CallXL.ClearRedoStack()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try

    End Sub

    Public Function TestImportGroupFromXLAsPicture() As Integer
        Using ExcelStatus As New ExcelStatus
            If Not ExcelStatus.CanLinkToExcel Then
                Return ExcelStatus.LocateResult
            End If
        End Using
        Return CallXL.TestImportGroupAsPicture

    End Function

End Module
End Namespace
