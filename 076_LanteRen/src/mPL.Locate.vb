Option Explicit On

''' <summary>The source types and what locating a source tells the user.</summary>
Partial Friend Module mPL

    ''' <summary>The application a source of the given file type opens in; 0 for none.</summary>
    Public Function AppType(ByVal vFileType As Integer) As Integer
        Select Case vFileType
            Case DMVBLibB.mConst.dmSrcFileTypeXLRanges, DMVBLibB.mConst.dmSrcFileTypeXLCharts, DMVBLibB.mConst.dmSrcFileTypeXLGroups
                Return DMVBLibB.mConst.dmSrcAppTypeXL
            Case DMVBLibB.mConst.dmSrcFileTypePPTOpen
                Return DMVBLibB.mConst.dmSrcAppTypePPTOpen
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>What a locate result tells the user (the library's messages, as the Excel add-in shows them).</summary>
    Public Function LocateResultMsg(ByVal vResult As Integer, ByVal vSrcAppType As Integer, ByVal vShowName As Boolean, ByVal vFileName As String, ByVal vAddr As String, ByVal vEmbedded As Boolean, ByVal vFriendly As String, ByVal vIndex As Integer, ByVal vIsChart As Boolean, ByVal vIsGroup As Boolean, ByVal vExtra As String, ByVal vIsText As Boolean, ByVal vIsSlide As Boolean) As String
        Return DMVBLibB.iVBLibConst2.LocateResultMsg(vResult, vShowName, vFileName)
    End Function

End Module
