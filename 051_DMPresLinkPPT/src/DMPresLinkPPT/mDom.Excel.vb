Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
Partial Module mDOM

    ''' <summary>
    ''' The Excel add-in's DM handler (through the director), in the Excel that runs; with vStartXL,
    ''' Excel is started when none runs. Nothing when no Excel can be reached.
    ''' </summary>
    Public Function CallXL(Optional ByVal vStartXL As Boolean = False) As Object
        Return mXLA.CallXLHandler(vStartXL)
    End Function

    ''' <summary>The COI library of the Visual Basic add-ins, through which events go to the director.</summary>
    Public Function DMCoiCom() As Global.DMCoiCom.DMCoiLib
        Return Global.DMCoiCom.Globals.CoiLib
    End Function

    ''' <summary>
    ''' Whether Excel's DM handler can be reached (with vStartXL, Excel is started when none runs);
    ''' when it can't, and vShowMsg, the user is told that Excel is closed.
    ''' </summary>
    Public Function ExcelIsRunning(Optional ByVal vStartXL As Boolean = False, Optional ByVal vShowMsg As Boolean = True) As Boolean
        Try
            If CallXL(vStartXL) IsNot Nothing Then Return True
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        If vShowMsg Then mPL.MsgTestResult(DMVBLibB.iVBLibConst2.dmLocateXLClosed, DMVBLibB.iVBLibConst2.dmSrcAppTypeXL)
        Return False
    End Function

End Module
End Namespace
