Option Explicit On

Imports DMVBLibB
Imports Excel = Microsoft.Office.Interop.Excel
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' Excel ranges embedded in Word: Excel's add-in saves the source range as a workbook of its own,
''' which is embedded at the Word selection; the link's record, as a picture's, says where the
''' object stands, and its destination type what it was embedded as (an Excel sheet, an Excel chart
''' or an MS Graph, a dmDest value). An update embeds the source again in the old object's place,
''' at its size.
''' </summary>
Partial Friend Module mWordLink

    ''' <summary>
    ''' The range selected in the Excel that runs, embedded at the Word selection as vDestType and
    ''' linked; 0 when there is none or it can't be embedded.
    ''' </summary>
    Public Function LinkSelectionEmbedded(ByVal vNameToUse As String, ByVal vDestType As Integer) As Integer
        Dim lXL As Object = mXLA.GetXL(False)
        If lXL Is Nothing OrElse Not TypeOf lXL.Selection Is Excel.Range Then Return 0
        Dim lDoc As Word.Document = mDOM.HostApp.ActiveDocument
        Dim lStart As Integer = mDOM.HostApp.Selection.Range.Start
        Dim lItem As New cLinkObject With {.SrcLM = NewSrcLM(lXL.Selection, vNameToUse, CStr(vDestType)), .TextRange = lDoc.Range(lStart, lStart + 1), .DestType = vDestType}
        If Embed(lDoc, lItem.SrcLM, lStart) Is Nothing Then Return 0
        lItem.InlineRange = lItem.TextRange
        SaveTextLink(lDoc, lItem)
        Return 1
    End Function

    ''' <summary>Whether a link's source is embedded (its destination type a dmDest value).</summary>
    Private Function IsEmbedded(ByVal vSrcLM As iSrcLM) As Boolean
        Return IsNumeric(vSrcLM.DestType)
    End Function

    ''' <summary>
    ''' The source's range saved by Excel's add-in as a temporary workbook and embedded at vStart;
    ''' Nothing (the locate result logged) when Excel could not save it.
    ''' </summary>
    Private Function Embed(ByVal vDoc As Word.Document, ByVal vSrcLM As iSrcLM, ByVal vStart As Integer) As Word.InlineShape
        Dim lFile As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xlsx")
        Try
            Dim lResult As Integer = mDOM.CallXL(False).CopyOpenRangeEmbXLS(vSrcLM.FileName, vSrcLM.DMSheetSlide & "!" & vSrcLM.AddrActual, vSrcLM.Path, vSrcLM.FileUIDToTry, 0, False, lFile)
            If lResult = DMVBLibB.mConst.dmLocateOK Then Return vDoc.Range(vStart, vStart).InlineShapes.AddOLEObject(FileName:=lFile)
            EvtaTra.Utilities.Logger.LogError("Embedding " & vSrcLM.AddrActual & " of " & vSrcLM.FileName & " failed (" & lResult & ")")
            Return Nothing
        Finally
            If IO.File.Exists(lFile) Then IO.File.Delete(lFile)
        End Try
    End Function

    ''' <summary>The embedded object's source embedded again in the old one's place, at its size; the link keeps the time.</summary>
    Private Sub UpdateEmbedded(ByVal vDoc As Word.Document, ByVal vItem As cLinkObject)
        Dim lStart As Integer = vItem.MyRange().Start
        Dim lOld As Word.InlineShape = vDoc.Range(lStart, lStart).InlineShapes(1)
        Dim lNew As Word.InlineShape = Embed(vDoc, vItem.SrcLM, lStart)
        If lNew Is Nothing Then Throw New InvalidOperationException("The source of " & vItem.LinkID & " could not be embedded")
        lNew.Width = lOld.Width
        lNew.Height = lOld.Height
        lOld.Delete()
        vItem.SrcLM.LastUpdate = CStr(Now)
        SaveTextLink(vDoc, vItem)
    End Sub

End Module
