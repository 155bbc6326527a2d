Option Explicit On

Imports DMVBLibB

''' <summary>
''' PowerPoint as the Word add-in reaches it: its add-in's handler (through the director), in the
''' PowerPoint that runs (started when none runs), as mXLA reaches Excel's.
''' </summary>
Friend Module mPPA

    ''' <summary>
    ''' Opens the presentation vFileName of vPath read only through PowerPoint's add-in:
    ''' rLocateResult is the locate code, rOpenedReadOnly whether it was had, rDescription its
    ''' description.
    ''' </summary>
    Public Sub LocateSourceFile(ByVal vFileName As String, ByVal vPath As String, ByVal vFileID As String, ByRef rLocateResult As Integer, ByRef rOpenedReadOnly As Boolean, ByVal vOwner As Object, ByRef rDescription As String, ByVal vMRUNames As Object)
        Dim lFound As iSrcFile = mDOM.DMCoiCom().GetDMCoiHandler(CreateObject("PowerPoint.Application")).LocateSourceFile(vFileName, vPath, vFileID, New DMDMSLib.OpenDocumentOptions With {.IsReadOnly = True}, vMRUNames)
        rLocateResult = lFound.LocateResultFileLevel
        rOpenedReadOnly = (rLocateResult = DMVBLibB.mConst.dmLocateOK)
        rDescription = lFound.Description
    End Sub

End Module
