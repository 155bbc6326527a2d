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

    ''' <summary>
    ''' The Excel that runs, asked once until ReleaseOpenXL (gXLQueried); Nothing when none runs,
    ''' rError True when the question failed.
    ''' </summary>
    Public Function GetOpenXL(ByRef rError As Boolean) As Object
        If Not gXLQueried Then
            gXLQueried = True
            Try
                gOpenXL = GetObject(, "Excel.Application")
            Catch ex As Exception
                gOpenXL = Nothing
                rError = True
            End Try
        End If
        Return gOpenXL
    End Function

    ''' <summary>
    ''' The Excel add-in's handler (through the director), in the Excel that runs; with vStartXL,
    ''' Excel is started when none runs.
    ''' </summary>
    Public Function CallXLHandler(ByVal vStartXL As Boolean) As Object
        Dim lError As Boolean
        Dim lXL As Object = GetOpenXL(lError)
        If lXL Is Nothing AndAlso vStartXL Then
            lXL = CreateObject("Excel.Application")
            gOpenXL = lXL
        End If
        If lXL Is Nothing Then Return Nothing
        Return mDOM.DMCoiCom().GetDMCoiHandler(lXL, True)
    End Function

    ''' <summary>
    ''' Lets go of the Excel that GetOpenXL found, so the next call asks again.
    ''' </summary>
    Public Sub ReleaseOpenXL()
        Try
            If gOpenXL IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(gOpenXL) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(gOpenXL)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
        gOpenXL = Nothing
        gXLQueried = False
    End Sub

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

    ''' <summary>
    ''' Opens the workbook vFileName of vPath read only in Excel (through Excel's DM handler) for
    ''' its information: rLocateResult is the locate code, rOpenedReadOnly whether it was had,
    ''' rDescription its description.
    ''' </summary>
    Public Sub LocateSourceFileA(ByVal vFileName As String, ByVal vPath As String, ByVal vFileID As String, ByRef rLocateResult As Integer, ByRef rOpenedReadOnly As Boolean, ByVal vMRUNames As String, ByRef rDescription As String)
        Dim found As DMVBLibB.iSrcFile = CallXL(True).LocateSourceFileA(vFileName, vPath, vFileID, True, vMRUNames)
        rLocateResult = found.LocateResultFileLevel
        rOpenedReadOnly = (rLocateResult = DMVBLibB.mConst.dmLocateOK)
        rDescription = found.Description
    End Sub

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
    ''' Gives the chart of rTo the user's standard chart type vChartName, as Excel keeps it (a
    ''' user-defined chart type); False when there is no Excel, no chart, or the type can't be
    ''' applied.
    ''' </summary>
    Private Function ApplyStdChartFormatHelper(ByVal vExcelApp As Object, ByRef rTo As Microsoft.Office.Interop.PowerPoint.Shape, ByVal vChartName As String) As Boolean
        If vExcelApp Is Nothing OrElse rTo Is Nothing OrElse rTo.HasChart <> Microsoft.Office.Core.MsoTriState.msoTrue Then Return False
        Try
            CObj(rTo.Chart).ApplyCustomType(22, vChartName) ' 22: xlUserDefined
            Return True
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The theme colours of Excel's book template (Book.xltx in its start-up folder) become the
    ''' presentation's; nothing happens when there is no such template.
    ''' </summary>
    Private Sub CopyColorsAndStylesFromBookXLTHelper(ByVal vExcelApp As Object, ByVal vPres As Microsoft.Office.Interop.PowerPoint.Presentation)
        If vExcelApp Is Nothing OrElse vPres Is Nothing Then Exit Sub
        Dim bookXLT As String = System.IO.Path.Combine(CStr(vExcelApp.StartupPath), "Book.xltx")
        If Not System.IO.File.Exists(bookXLT) Then Exit Sub
        Dim book As Object = Nothing
        Try
            book = vExcelApp.Workbooks.Open(bookXLT, ReadOnly:=True)
            Dim fromColors As Object = book.Theme.ThemeColorScheme
            Dim toColors As Object = CObj(vPres.SlideMaster).Theme.ThemeColorScheme
            For i As Integer = 1 To 12
                toColors.Colors(i).RGB = fromColors.Colors(i).RGB
            Next
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        Finally
            If book IsNot Nothing Then book.Close(False)
        End Try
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
