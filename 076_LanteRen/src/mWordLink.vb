Option Explicit On

Imports DMVBLibB
Imports EvtaTra.Utilities
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' Word tables linked to Excel ranges. A linked table carries its link's ID (dmTagWordUID and a
''' GUID) as its own ID; the document keeps, under that ID, the link's source (file, sheet,
''' address, last update) and, under dmTagWordSkipRule and the ID, the table's skip rule.
''' </summary>
Friend Module mWordLink

    Public Const gcDestTypeWordTable As String = "Word Table"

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

    ''' <summary>The linked item on a Word table; Nothing when the table is not linked.</summary>
    Public Function LoadLink(ByVal vDoc As Word.Document, ByVal vTable As Word.Table) As cLinkObject
        Dim lID As String = TableUID(vTable)
        If lID = "" Then Return Nothing
        Dim lXML As String = GetVar(vDoc, lID)
        If lXML = "" Then Return Nothing
        Dim lMain As XElement = XElement.Parse(lXML)
        Dim lSrcLM As New iSrcLM With {
            .FileName = lMain.Element("FileName")?.Value,
            .Path = lMain.Element("Path")?.Value,
            .DMSheetSlide = lMain.Element("SheetSlideName")?.Value,
            .AddrActual = lMain.Element("Address")?.Value,
            .Friendly = lMain.Element("LMFriendly")?.Value,
            .LastUpdate = lMain.Element("LastUpdate")?.Value,
            .DestType = lMain.Element("DestType")?.Value}
        Dim lWordTable As New cWordTable
        lWordTable.Init(vTable, LoadSkipRule(vDoc, vTable))
        Return New cLinkObject With {.SrcLM = lSrcLM, .WordTable = lWordTable, .DestType = DMVBLibB.mConst.dmDestEmbWord}
    End Function

    ''' <summary>Keeps the link of a Word table in its document.</summary>
    Public Sub SaveLink(ByVal vDoc As Word.Document, ByVal vTable As Word.Table, ByVal vSrcLM As iSrcLM)
        Dim lMain As New XElement(gcXMLMain,
            New XElement("FileName", vSrcLM.FileName),
            New XElement("Path", vSrcLM.Path),
            New XElement("SheetSlideName", vSrcLM.DMSheetSlide),
            New XElement("Address", vSrcLM.AddrActual),
            New XElement("LMFriendly", vSrcLM.Friendly),
            New XElement("LastUpdate", vSrcLM.LastUpdate),
            New XElement("DestType", vSrcLM.DestType))
        SetVar(vDoc, TableUID(vTable, True), lMain.ToString(SaveOptions.DisableFormatting))
    End Sub

    ''' <summary>Drops a table's link (the table and its text stay); its skip rule stays with it.</summary>
    Public Sub RemoveLink(ByVal vDoc As Word.Document, ByVal vTable As Word.Table)
        Dim lID As String = TableUID(vTable)
        If lID <> "" Then DeleteVar(vDoc, lID)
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
    ''' Drops the records whose table is gone from the document: links and skip rules. Returns how
    ''' many were dropped.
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
            If lID.StartsWith(mConst.dmTagWordUID, StringComparison.Ordinal) AndAlso Not lIDs.Contains(lID) Then lGone.Add(lVar)
        Next
        For Each lVar As Word.Variable In lGone
            lVar.Delete()
        Next
        Return lGone.Count
    End Function

#End Region

#Region " Linked items "

    ''' <summary>The linked items on the given Word tables, in their order.</summary>
    Public Function LinkedItems(ByVal vDoc As Word.Document, ByVal vTables As Word.Tables) As iCollection
        Dim lItems As New iCollection
        For Each lTable As Word.Table In vTables
            Dim lItem As cLinkObject = LoadLink(vDoc, lTable)
            If lItem IsNot Nothing Then lItems.Add(lItem)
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
        Return lWkb.Worksheets(vSrcLM.DMSheetSlide).Range(vSrcLM.AddrActual)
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
    ''' Brings the link's source up to date in its Word table: the source's cells read again and put
    ''' into the table's rows and cells as its skip rule chooses; the link keeps the time.
    ''' </summary>
    Public Sub UpdateLink(ByVal vDoc As Word.Document, ByVal vItem As cLinkObject)
        Dim lXLTable As New cXLTable
        lXLTable.Load(SourceRange(vItem.SrcLM))
        lXLTable.WordTable = vItem.WordTable
        vItem.WordTable.Paste(lXLTable)
        vItem.SrcLM.LastUpdate = CStr(Now)
        SaveLink(vDoc, vItem.WordTable.Table, vItem.SrcLM)
    End Sub

#End Region

End Module
