Option Explicit On

Imports DMVBLibB.iDirector
Imports DMUtilities
Imports DMLinkLib
Imports BelreVo.Interop.OfficeProgressMeter
Imports EvtaTra.Utilities

Imports System.Runtime.InteropServices

Friend Module mXLA

    'contains a reference to the Excel Application object
    Private gOpenXL As Object

    'whether querying XL for open status has happened yet ... 
    'only query the first time to save time and avoid calling XL if it isn't open
    Private gXLQueried As Boolean

    Public LastXLErrMsg As String
    Public LastXLErrLocateResult As Integer

    '*************************************************************************************
    'IsExcelOpen
    'Inputs:     none
    'Returns:    True if Excel is open, false if not
    'Purpose:    figures out whether the Excel application is open
    '*************************************************************************************
    Public Function IsExcelOpen() As Boolean

        Dim lEx As Boolean = False
        Dim XLInst As Object
        Dim IsOpen As Boolean

        'call GetOpenXL to get an instance of Excel
        XLInst = GetOpenXL(lEx)

        IsOpen = Not XLInst Is Nothing
        ' Only presence is reported, so the instance is released at once; holding the reference
        ' would keep the Excel COM object alive.
        If XLInst IsNot Nothing Then Marshal.ReleaseComObject(XLInst)

        Return IsOpen

    End Function

    ''' <summary>
    ''' The Excel that runs, asked once (gXLQueried); Nothing when none runs, rError True when the
    ''' question failed.
    ''' </summary>
    Private Function GetOpenXL(ByRef rError As Boolean) As Object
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
        Dim lXL As Object = GetXL(vStartXL)
        If lXL Is Nothing Then Return Nothing
        Return mDOM.DMCoiCom().GetDMCoiHandler(lXL)
    End Function

    ''' <summary>
    ''' The Excel that runs; with vStartXL, Excel is started when none runs, and kept as the one
    ''' that runs. Nothing when none runs and none may be started.
    ''' </summary>
    Public Function GetXL(ByVal vStartXL As Boolean) As Object
        Dim lError As Boolean
        Dim lXL As Object = GetOpenXL(lError)
        If lXL Is Nothing AndAlso vStartXL Then
            gOpenXL = CreateObject("Excel.Application")
            lXL = gOpenXL
        End If
        Return lXL
    End Function

    Public Sub ClearRedoStack()

        Try
            ' Any failure, including Excel not being reachable, is logged and not rethrown, so
            ' clearing the redo stack never interrupts the caller.
            mDOM.CallXL(False).ClearRedoStack()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub

End Module
