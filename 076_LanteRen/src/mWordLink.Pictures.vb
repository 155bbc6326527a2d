Option Explicit On

Imports DMVBLibB
Imports Excel = Microsoft.Office.Interop.Excel
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' Excel ranges and charts linked into Word as pictures: Excel copies the source's picture, which
''' is pasted at the Word selection; the link's record, as a linked text's, says where the picture
''' stands. An update pastes the source's picture again in the old one's place, at its size.
''' </summary>
Partial Friend Module mWordLink

    Public Const gcDestTypePicture As String = "Picture"

    ''' <summary>
    ''' The range selected in the Excel that runs or, with vChart, the chart active there, linked as
    ''' its picture at the Word selection; 0 when there is none.
    ''' </summary>
    Public Function LinkSelectionAsPicture(ByVal vChart As Boolean) As Integer
        Dim lXL As Object = mXLA.GetXL(False)
        If lXL Is Nothing Then Return 0
        Dim lSource As Object
        Dim lSrcLM As iSrcLM
        If vChart Then
            If lXL.ActiveChart Is Nothing Then Return 0
            lSource = lXL.ActiveChart.Parent
            Dim lWkb As Object = lSource.Parent.Parent
            lSrcLM = New iSrcLM With {.FileName = lWkb.Name, .Path = lWkb.Path, .DMSheetSlide = lSource.Parent.Name, .AddrActual = lSource.Name,
                                      .Friendly = lSource.Name, .LastUpdate = CStr(Now), .DestType = gcDestTypePicture, .FileType = DMVBLibB.mConst.dmSrcFileTypeXLCharts}
        Else
            lSource = lXL.Selection
            If Not TypeOf lSource Is Excel.Range Then Return 0
            lSrcLM = NewSrcLM(lSource, "", gcDestTypePicture)
        End If
        Dim lDoc As Word.Document = mDOM.HostApp.ActiveDocument
        Dim lStart As Integer = mDOM.HostApp.Selection.Range.Start
        lSource.CopyPicture(Excel.XlPictureAppearance.xlScreen, Excel.XlCopyPictureFormat.xlPicture)
        PastePicture(lDoc, lStart)
        Dim lItem As New cLinkObject With {.SrcLM = lSrcLM, .TextRange = lDoc.Range(lStart, lStart + 1), .DestType = DMVBLibB.mConst.dmDestDMShape}
        lItem.InlineRange = lItem.TextRange
        SaveTextLink(lDoc, lItem)
        Return 1
    End Function

    ''' <summary>The picture Excel copied, pasted at vStart.</summary>
    Private Function PastePicture(ByVal vDoc As Word.Document, ByVal vStart As Integer) As Word.InlineShape
        vDoc.Range(vStart, vStart).Paste()
        Return vDoc.Range(vStart, vStart).InlineShapes(1)
    End Function

    ''' <summary>
    ''' The picture link's source (its range, or the chart object the address names on its sheet)
    ''' pasted again in the old picture's place, at its size; the link keeps the time.
    ''' </summary>
    Private Sub UpdatePicture(ByVal vDoc As Word.Document, ByVal vItem As cLinkObject)
        Dim lStart As Integer = vItem.MyRange().Start
        Dim lOld As Word.InlineShape = vDoc.Range(lStart, lStart).InlineShapes(1)
        Dim lSource As Object = If(vItem.SrcLM.FileType = DMVBLibB.mConst.dmSrcFileTypeXLCharts, SourceSheet(vItem.SrcLM).ChartObjects(vItem.SrcLM.AddrActual), SourceRange(vItem.SrcLM))
        lSource.CopyPicture(Excel.XlPictureAppearance.xlScreen, Excel.XlCopyPictureFormat.xlPicture)
        lOld.Delete()
        Dim lNew As Word.InlineShape = PastePicture(vDoc, lStart)
        lNew.Width = lOld.Width
        lNew.Height = lOld.Height
        vItem.SrcLM.LastUpdate = CStr(Now)
        SaveTextLink(vDoc, vItem)
    End Sub

End Module
