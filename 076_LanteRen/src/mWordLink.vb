Option Explicit On

Imports DMVBLibB
Imports EvtaTra.Utilities
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' Word tables and texts linked to Excel ranges. A linked table carries its link's ID
''' (dmTagWordUID and a GUID) as its own ID; the document keeps, under that ID, the link's source
''' (file, sheet, address, last update) and, under dmTagWordSkipRule and the ID, the table's skip
''' rule. A linked text's record (its own ID) also says where the text stands.
''' </summary>
Friend Module mWordLink

    Public Const gcDestTypeWordTable As String = "Word Table"
    Public Const gcDestTypeText As String = "Text"

    Private Const gcXMLMain As String = "Main"
    Private Const gcSkipRuleDelim As String = "|"

#Region " The link's record "

    ''' <summary>The table's link ID; with vCreate, a table that has none is given one.</summary>
    Public Function TableUID(ByVal vTable As Word.Table, Optional ByVal vCreate As Boolean = False) As String
        Dim lID As String = vTable.ID
        If lID IsNot Nothing AndAlso lID.StartsWith(mConst.dmTagWordUID, StringComparison.Ordinal) Then Return lID
        If Not vCreate Then Return ""
        lID = mConst.dmTagWordUID & Guid.NewGuid().ToString("N")
        vTable.ID = lID
        Return lID
    End Function

    Private Function GetVar(ByVal vDoc As Word.Document, ByVal vName As String) As String
        For Each lVar As Word.Variable In vDoc.Variables
            If lVar.Name = vName Then Return lVar.Value
        Next
        Return ""
    End Function

    Private Sub SetVar(ByVal vDoc As Word.Document, ByVal vName As String, ByVal vValue As String)
        For Each lVar As Word.Variable In vDoc.Variables
            If lVar.Name = vName Then
                lVar.Value = vValue
                Exit Sub
            End If
        Next
        vDoc.Variables.Add(vName, vValue)
    End Sub

    Private Sub DeleteVar(ByVal vDoc As Word.Document, ByVal vName As String)
        For Each lVar As Word.Variable In vDoc.Variables
            If lVar.Name = vName Then lVar.Delete()
        Next
    End Sub

    Private Function ReadSrcLM(ByVal vMain As XElement) As iSrcLM
        Return New iSrcLM With {
            .FileName = vMain.Element("FileName")?.Value,
            .Path = vMain.Element("Path")?.Value,
            .DMSheetSlide = vMain.Element("SheetSlideName")?.Value,
            .AddrActual = vMain.Element("Address")?.Value,
            .Friendly = vMain.Element("LMFriendly")?.Value,
            .LastUpdate = vMain.Element("LastUpdate")?.Value,
            .DestType = vMain.Element("DestType")?.Value,
            .FileType = CInt(If(vMain.Element("FileType")?.Value, "0"))}
    End Function

    Private Function WriteSrcLM(ByVal vSrcLM As iSrcLM) As XElement
        Return New XElement(gcXMLMain,
            New XElement("FileName", vSrcLM.FileName),
            New XElement("Path", vSrcLM.Path),
            New XElement("SheetSlideName", vSrcLM.DMSheetSlide),
            New XElement("Address", vSrcLM.AddrActual),
            New XElement("LMFriendly", vSrcLM.Friendly),
            New XElement("LastUpdate", vSrcLM.LastUpdate),
            New XElement("DestType", vSrcLM.DestType),
            New XElement("FileType", vSrcLM.FileType))
    End Function

    ''' <summary>The link record (XML) of a Word table; "" when the table is not linked.</summary>
    Public Function LinkXML(ByVal vDoc As Word.Document, ByVal vTable As Word.Table) As String
        Dim lID As String = TableUID(vTable)
        Return If(lID = "", "", GetVar(vDoc, lID))
    End Function

    ''' <summary>The linked item on a Word table; Nothing when the table is not linked.</summary>
    Public Function LoadLink(ByVal vDoc As Word.Document, ByVal vTable As Word.Table) As cLinkObject
        Dim lXML As String = LinkXML(vDoc, vTable)
        If lXML = "" Then Return Nothing
        Dim lID As String = TableUID(vTable)
        Dim lWordTable As New cWordTable
        lWordTable.Init(vTable, LoadSkipRule(vDoc, vTable))
        Return New cLinkObject With {.SrcLM = ReadSrcLM(XElement.Parse(lXML)), .WordTable = lWordTable, .LinkID = lID, .DestType = DMVBLibB.mConst.dmDestEmbWord}
    End Function

    ''' <summary>Keeps the link of a Word table in its document.</summary>
    Public Sub SaveLink(ByVal vDoc As Word.Document, ByVal vTable As Word.Table, ByVal vSrcLM As iSrcLM)
        SetVar(vDoc, TableUID(vTable, True), WriteSrcLM(vSrcLM).ToString(SaveOptions.DisableFormatting))
    End Sub

    ''' <summary>
    ''' Keeps the link of a text (a cell's text, a tabbed table) in its document, with where the
    ''' text stands; a new link is given an ID.
    ''' </summary>
    Public Sub SaveTextLink(ByVal vDoc As Word.Document, ByVal vItem As cLinkObject)
        If vItem.LinkID = "" Then vItem.LinkID = mConst.dmTagWordUID & Guid.NewGuid().ToString("N")
        Dim lMain As XElement = WriteSrcLM(vItem.SrcLM)
        lMain.Add(New XElement("Start", vItem.MyRange().Start), New XElement("End", vItem.MyRange().End))
        SetVar(vDoc, vItem.LinkID, lMain.ToString(SaveOptions.DisableFormatting))
    End Sub

    ''' <summary>
    ''' The linked texts of the document; given a stretch of it, those that touch it. Nothing is
    ''' read of a record that is not a text's.
    ''' </summary>
    Public Function TextLinks(ByVal vDoc As Word.Document, Optional ByVal vRange As Word.Range = Nothing) As List(Of cLinkObject)
        Dim lItems As New List(Of cLinkObject)
        For Each lVar As Word.Variable In vDoc.Variables
            If Not lVar.Name.StartsWith(mConst.dmTagWordUID, StringComparison.Ordinal) Then Continue For
            Dim lMain As XElement = XElement.Parse(lVar.Value)
            If lMain.Element("Start") Is Nothing Then Continue For
            Dim lStart As Integer = CInt(lMain.Element("Start").Value)
            Dim lEnd As Integer = CInt(lMain.Element("End").Value)
            If vRange IsNot Nothing AndAlso (lEnd < vRange.Start OrElse lStart > vRange.End) Then Continue For
            Dim lItem As New cLinkObject With {.SrcLM = ReadSrcLM(lMain), .LinkID = lVar.Name, .TextRange = vDoc.Range(lStart, lEnd), .DestType = DMVBLibB.mConst.dmDestText}
            If lItem.SrcLM.DestType = gcDestTypePicture OrElse IsEmbedded(lItem.SrcLM) Then
                lItem.InlineRange = lItem.TextRange
                lItem.DestType = If(IsEmbedded(lItem.SrcLM), CInt(lItem.SrcLM.DestType), DMVBLibB.mConst.dmDestDMShape)
            End If
            lItems.Add(lItem)
        Next
        Return lItems
    End Function

    ''' <summary>Drops an item's link (the table or the text stays); a table's skip rule stays with it.</summary>
    Public Sub RemoveLink(ByVal vDoc As Word.Document, ByVal vItem As cLinkObject)
        DeleteVar(vDoc, vItem.LinkID)
    End Sub

    ''' <summary>The table's skip rule: none (nothing kept) when the table has none.</summary>
    Public Function LoadSkipRule(ByVal vDoc As Word.Document, ByVal vTable As Word.Table) As cSkipRule
        Dim lRule As New cSkipRule
        Dim lID As String = TableUID(vTable)
        If lID = "" Then Return lRule
        Dim lParts() As String = Split(GetVar(vDoc, mConst.dmTagWordSkipRule & lID), gcSkipRuleDelim)
        If UBound(lParts) = 3 Then
            lRule.StetRowsAtTop = CInt(lParts(0))
            lRule.StetRowsAtBottom = CInt(lParts(1))
            lRule.StetBlankRows = CBool(lParts(2))
            lRule.StetBlankCols = CBool(lParts(3))
        End If
        Return lRule
    End Function

    Public Sub SaveSkipRule(ByVal vDoc As Word.Document, ByVal vTable As Word.Table, ByVal vRule As cSkipRule)
        SetVar(vDoc, mConst.dmTagWordSkipRule & TableUID(vTable, True), Join(New String() {CStr(vRule.StetRowsAtTop), CStr(vRule.StetRowsAtBottom), CStr(vRule.StetBlankRows), CStr(vRule.StetBlankCols)}, gcSkipRuleDelim))
    End Sub

    ''' <summary>
    ''' Drops the records whose table or text is gone from the document: links and skip rules.
    ''' Returns how many were dropped.
    ''' </summary>
    Public Function CleanUpRecords(ByVal vDoc As Word.Document) As Integer
        Dim lIDs As New List(Of String)
        For Each lTable As Word.Table In vDoc.Tables
            lIDs.Add(TableUID(lTable))
        Next
        Dim lGone As New List(Of Word.Variable)
        For Each lVar As Word.Variable In vDoc.Variables
            Dim lID As String = lVar.Name
            If lID.StartsWith(mConst.dmTagWordSkipRule, StringComparison.Ordinal) Then lID = lID.Substring(mConst.dmTagWordSkipRule.Length)
            If Not lID.StartsWith(mConst.dmTagWordUID, StringComparison.Ordinal) OrElse lIDs.Contains(lID) Then Continue For
            Dim lEnd As XElement = If(lID = lVar.Name, XElement.Parse(lVar.Value).Element("End"), Nothing)
            If lEnd Is Nothing OrElse CInt(lEnd.Value) > vDoc.Content.End Then lGone.Add(lVar)
        Next
        For Each lVar As Word.Variable In lGone
            lVar.Delete()
        Next
        Return lGone.Count
    End Function

#End Region

#Region " Linked items "

    ''' <summary>
    ''' The linked items on the given Word tables, in their order, then the linked texts that touch
    ''' the given stretch (all of them without one).
    ''' </summary>
    Public Function LinkedItems(ByVal vDoc As Word.Document, ByVal vTables As Word.Tables, Optional ByVal vRange As Word.Range = Nothing) As iCollection
        Dim lItems As New iCollection
        For Each lTable As Word.Table In vTables
            Dim lItem As cLinkObject = LoadLink(vDoc, lTable)
            If lItem IsNot Nothing Then lItems.Add(lItem)
        Next
        For Each lItem As cLinkObject In TextLinks(vDoc, vRange)
            lItems.Add(lItem)
        Next
        Return lItems
    End Function

#End Region

#Region " The Excel side "

    ''' <summary>
    ''' The source's range, its workbook opened in the Excel that runs (started when needed) unless
    ''' it is open there already.
    ''' </summary>
    Public Function SourceRange(ByVal vSrcLM As iSrcLM) As Object
        Return SourceSheet(vSrcLM).Range(vSrcLM.AddrActual)
    End Function

    ''' <summary>The source's sheet, its workbook opened as SourceRange opens it.</summary>
    Public Function SourceSheet(ByVal vSrcLM As iSrcLM) As Object
        Dim lXL As Object = mXLA.GetXL(True)
        Dim lFullName As String = IO.Path.Combine(vSrcLM.PathToTry(), vSrcLM.FileName)
        Dim lWkb As Object = Nothing
        For Each lOpen As Object In lXL.Workbooks
            If String.Equals(lOpen.FullName, lFullName, StringComparison.OrdinalIgnoreCase) OrElse (vSrcLM.PathToTry() = "" AndAlso lOpen.Name = vSrcLM.FileName) Then
                lWkb = lOpen
                Exit For
            End If
        Next
        If lWkb Is Nothing Then lWkb = lXL.Workbooks.Open(lFullName)
        Return lWkb.Worksheets(vSrcLM.DMSheetSlide)
    End Function

    ''' <summary>The source of a link to an Excel range: its workbook, sheet and address.</summary>
    Public Function NewSrcLM(ByVal vRange As Object, ByVal vNameToUse As String, ByVal vDestType As String) As iSrcLM
        Dim lWkb As Object = vRange.Worksheet.Parent
        Return New iSrcLM With {
            .FileName = lWkb.Name,
            .Path = lWkb.Path,
            .DMSheetSlide = vRange.Worksheet.Name,
            .AddrActual = vRange.Address.ToString(),
            .Friendly = If(vNameToUse <> "", vNameToUse, vRange.Address.ToString()),
            .LastUpdate = CStr(Now),
            .DestType = vDestType}
    End Function

    ''' <summary>
    ''' The source's text as a linked text takes it: a tabbed table's rows as paragraphs, its cells
    ''' parted by tabs; a cell's text as Excel shows it.
    ''' </summary>
    Public Function SourceText(ByVal vRange As Object, ByVal vDestType As String) As String
        If vDestType <> mConst.dmDestTypeTabbedTable Then Return CStr(vRange.Cells(1, 1).Text)
        Dim lXLTable As New cXLTable
        lXLTable.Load(vRange)
        Dim lRows As New List(Of String)
        For lRow As Integer = 1 To lXLTable.DMRows.Count
            Dim lCells As New List(Of String)
            For lCol As Integer = 1 To lXLTable.DMRows.Item(lRow).DMCells.Count
                lCells.Add(lXLTable.DMRows.Item(lRow).DMCells.Item(lCol).FormattedText)
            Next
            lRows.Add(Join(lCells.ToArray(), vbTab))
        Next
        Return Join(lRows.ToArray(), vbCr)
    End Function

    ''' <summary>
    ''' Puts a linked text's new text in the place of its old one and keeps its link; the linked
    ''' texts after it move with the text.
    ''' </summary>
    Public Sub PutText(ByVal vDoc As Word.Document, ByVal vItem As cLinkObject, ByVal vText As String)
        Dim lRange As Word.Range = vItem.MyRange()
        Dim lOldEnd As Integer = lRange.End
        lRange.Text = vText
        ShiftTexts(vDoc, lOldEnd, lRange.End - lOldEnd, vItem.LinkID)
        SaveTextLink(vDoc, vItem)
    End Sub

    ''' <summary>The linked texts from vFrom on (vExceptID's apart) moved by vShift characters.</summary>
    Private Sub ShiftTexts(ByVal vDoc As Word.Document, ByVal vFrom As Integer, ByVal vShift As Integer, Optional ByVal vExceptID As String = "")
        For Each lOther As cLinkObject In TextLinks(vDoc)
            If lOther.LinkID = vExceptID OrElse lOther.MyRange().Start < vFrom Then Continue For
            lOther.TextRange = vDoc.Range(lOther.MyRange().Start + vShift, lOther.MyRange().End + vShift)
            SaveTextLink(vDoc, lOther)
        Next
    End Sub

    ''' <summary>
    ''' Brings the link's source up to date in its Word table (the source's cells read again and put
    ''' into the table's rows and cells as its skip rule chooses), its text, its picture or its
    ''' embedded object; the link keeps the time.
    ''' </summary>
    Public Sub UpdateLink(ByVal vDoc As Word.Document, ByVal vItem As cLinkObject)
        If vItem.SrcLM.DestType = gcDestTypePicture Then
            UpdatePicture(vDoc, vItem)
            Exit Sub
        End If
        If IsEmbedded(vItem.SrcLM) Then
            UpdateEmbedded(vDoc, vItem)
            Exit Sub
        End If
        If vItem.WordTable Is Nothing Then
            ' Where the text stands now: an update of a text before it may have moved it.
            vItem.TextRange = TextLinks(vDoc).Find(Function(l) l.LinkID = vItem.LinkID).MyRange()
            vItem.SrcLM.LastUpdate = CStr(Now)
            PutText(vDoc, vItem, SourceText(SourceRange(vItem.SrcLM), vItem.SrcLM.DestType))
            Exit Sub
        End If
        Dim lXLTable As New cXLTable
        lXLTable.Load(SourceRange(vItem.SrcLM))
        lXLTable.WordTable = vItem.WordTable
        vItem.WordTable.Paste(lXLTable)
        vItem.SrcLM.LastUpdate = CStr(Now)
        SaveLink(vDoc, vItem.WordTable.Table, vItem.SrcLM)
    End Sub

#End Region

End Module
