Imports DMVBLibB
Imports VBC = DMVBLibB.mConst

Namespace DMPresLinkPPT
Partial Module mPPTDLL

    ''' <summary>
    ''' Opens rSrcLM's source for the user to edit (EditSource's View): its workbook writable in
    ''' Excel, left open, and its range (or chart or group) selected. The locate result is returned.
    ''' </summary>
    Public Function ShowSourceForEdit(ByVal rSrcLM As iSrcLM) As Integer
        If LocateSource(False, Nothing, rSrcLM, False) <> VBC.dmLocateOK Then Return rSrcLM.LocateResult
        If rSrcLM.FileType = VBC.dmSrcFileTypeXLCharts OrElse rSrcLM.FileType = VBC.dmSrcFileTypeXLGroups Then
            mDOM.CallXL().ActivateOpenChart(rSrcLM.FileName, rSrcLM.AddrActual, rSrcLM.Path, rSrcLM.FileUID)
        Else
            mDOM.CallXL().ActivateOpenRange(rSrcLM.FileName, rSrcLM.AddrActual, rSrcLM.Path, rSrcLM.FileUID)
        End If
        Return rSrcLM.LocateResult
    End Function

End Module
End Namespace
