Option Explicit On

''' <summary>Locating a source workbook through the Excel add-in's handler.</summary>
Partial Friend Module mXLA

    ''' <summary>
    ''' Opens the workbook vFileName of vPath read only in Excel (through Excel's add-in) for its
    ''' information: rLocateResult is the locate code, rOpenedReadOnly whether it was had,
    ''' rDescription its description.
    ''' </summary>
    Public Sub LocateSourceFileA(ByVal vFileName As String, ByVal vPath As String, ByVal vFileID As String, ByRef rLocateResult As Integer, ByRef rOpenedReadOnly As Boolean, ByRef rDescription As String, ByVal vMRUNames As Object)
        Dim lFound As DMVBLibB.iSrcFile = mDOM.CallXL(True).LocateSourceFileA(vFileName, vPath, vFileID, True, vMRUNames)
        rLocateResult = lFound.LocateResultFileLevel
        rOpenedReadOnly = (rLocateResult = DMVBLibB.mConst.dmLocateOK)
        rDescription = lFound.Description
    End Sub

End Module
