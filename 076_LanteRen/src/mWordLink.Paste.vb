Option Explicit On

Imports DMVBLibB
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' Linked items cut, copied and pasted with Word's text, as Excel's add-in carries its cells'
''' links (104's mCutCopyPaste): a cut or copy keeps the selection's linked items and where each
''' stands in it (mDOM's copy state); once Word has pasted what was cut or copied, each is linked
''' again where its copy stands, under a new ID for a copy, under its own for a cut (whose links
''' left the text with it, and which is pasted once). The linked texts after a cut or a paste move
''' with the text; a paste of something else takes no links.
''' </summary>
Partial Friend Module mWordLink

    ' Where the paste goes (the selection's start and end) and the document's length before it.
    Private gPasteStart, gPasteEnd, gPasteDocEnd As Integer

    ''' <summary>Keeps the selection's linked items (the texts wholly in it) for a paste; vCut: Word takes them out.</summary>
    Public Sub CutCopy(ByVal vCut As Boolean)
        Dim lDoc As Word.Document = mDOM.HostApp.ActiveDocument
        Dim lSel As Word.Range = mDOM.HostApp.Selection.Range
        mDOM.DidCut = vCut
        mDOM.CopyFromDocName = lDoc.Name
        mDOM.CopyFromRange = lSel
        mDOM.CopyFromContents = lSel.Text
        mDOM.CopyFromLen = Len(mDOM.CopyFromContents)
        mDOM.CopyFromShapes = New iCollection
        mDOM.CopyFromUIDs = New Collection
        mDOM.CopyFromOffsets = New Collection
        For Each lItem As cLinkObject In LinkedItems(lDoc, lSel.Tables, lSel)
            Dim lText As Boolean = lItem.WordTable Is Nothing
            If lText AndAlso (lItem.MyRange().Start < lSel.Start OrElse lItem.MyRange().End > lSel.End) Then Continue For
            mDOM.CopyFromShapes.Add(lItem)
            mDOM.CopyFromUIDs.Add(lItem.LinkID)
            mDOM.CopyFromOffsets.Add(If(lText, lItem.MyRange().Start - lSel.Start, 0))
            If vCut AndAlso lText Then RemoveLink(lDoc, lItem)
        Next
        If vCut Then ShiftTexts(lDoc, lSel.End, -mDOM.CopyFromLen)
    End Sub

    ''' <summary>Notes where the paste goes, before Word pastes.</summary>
    Public Sub BeforePaste()
        gPasteStart = mDOM.HostApp.Selection.Start
        gPasteEnd = mDOM.HostApp.Selection.End
        gPasteDocEnd = mDOM.HostApp.ActiveDocument.Content.End
    End Sub

    ''' <summary>
    ''' After Word pasted: the linked texts after the paste moved with it and, when the paste is what
    ''' was cut or copied, its linked items linked again there (its tables in their order).
    ''' </summary>
    Public Sub AfterPaste()
        Dim lDoc As Word.Document = mDOM.HostApp.ActiveDocument
        Dim lShift As Integer = lDoc.Content.End - gPasteDocEnd
        ShiftTexts(lDoc, gPasteEnd, lShift)
        Dim lPasted As Word.Range = lDoc.Range(gPasteStart, gPasteEnd + lShift)
        If mDOM.CopyFromShapes Is Nothing OrElse lPasted.Text <> mDOM.CopyFromContents Then Exit Sub
        Dim lTables As New Queue(Of Word.Table)(lPasted.Tables.Cast(Of Word.Table))
        For i As Integer = 1 To mDOM.CopyFromShapes.Count
            Dim lItem As cLinkObject = mDOM.CopyFromShapes.Item(i)
            Dim lID As String = If(mDOM.DidCut, CStr(mDOM.CopyFromUIDs(i)), "")
            If lItem.WordTable Is Nothing Then
                Dim lStart As Integer = gPasteStart + CInt(mDOM.CopyFromOffsets(i))
                SaveTextLink(lDoc, New cLinkObject With {.SrcLM = lItem.SrcLM, .LinkID = lID, .TextRange = lDoc.Range(lStart, lStart + lItem.MyRange().End - lItem.MyRange().Start)})
            ElseIf lTables.Count > 0 Then
                Dim lTable As Word.Table = lTables.Dequeue()
                lTable.ID = lID
                SaveLink(lDoc, lTable, lItem.SrcLM)
                SaveSkipRule(lDoc, lTable, lItem.WordTable.SkipRule)
            End If
        Next
        If mDOM.DidCut Then mDOM.CopyFromShapes = Nothing
    End Sub

End Module
