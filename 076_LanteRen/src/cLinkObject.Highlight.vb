Imports WD = Microsoft.Office.Interop.Word

''' <summary>
''' A linked item shown highlighted in the user's link highlight colour (LinkHighlightColor, 0 when
''' unset, as PowerPoint's add-in takes it): a table by its outer borders (the left one alone with
''' the HighlightLeftOnly setting), a floating shape or a picture in a table by its outline. What
''' they were is kept in the document under the item's ID (after dmTagWordOrigBorderShared) until
''' the highlight is taken off: a group per property (colour, style, width, visibility), its
''' values by side (top, left, right, bottom), gcHighlightEdgeNA for one left as it was. A linked
''' text shows none.
''' </summary>
Partial Public Class cLinkObject

    Private Shared ReadOnly gcSides() As WD.WdBorderType = {WD.WdBorderType.wdBorderTop, WD.WdBorderType.wdBorderLeft, WD.WdBorderType.wdBorderRight, WD.WdBorderType.wdBorderBottom}
    Private Shared ReadOnly gcTags() As String = {mConst.dmTagWordOrigBorderColor, mConst.dmTagWordOrigBorderStyle, mConst.dmTagWordOrigBorderWidth, mConst.dmTagWordOrigBorderVis}

    ''' <summary>Highlights the item (vOn) or gives it back the look it had; an item already so is left.</summary>
    Friend Sub Highlight(ByVal vDoc As WD.Document, ByVal vOn As Boolean)
        Dim lTarget As Object = Nothing
        Dim lLine As WD.LineFormat = Nothing
        Dim lEdges As New List(Of Object)
        If ShouldHighlightUsingLineFormat(lTarget, lLine) Then
            lEdges.Add(lLine)
        ElseIf gWordTable IsNot Nothing Then
            lEdges.AddRange(gcSides.Select(Function(s) CObj(gWordTable.Table.Borders(s))))
        Else
            Exit Sub
        End If
        Dim lName As String = mConst.dmTagWordOrigBorderShared & LinkID
        Dim lSaved As WD.Variable = Nothing
        For Each lVar As WD.Variable In vDoc.Variables
            If lVar.Name = lName Then lSaved = lVar
        Next
        If vOn = (lSaved IsNot Nothing) Then Exit Sub
        If vOn Then
            gWasLeftEdgeOnly = lLine Is Nothing AndAlso CBool(mPL.ReadSetting(mConst.dmRegHighlightLeftEdgeOnly, False))
            Dim lColor As Integer = CInt(mPL.ReadSetting(mConst.dmRegLinkHighlightColor, 0))
            Dim lValues As New List(Of String())
            For i As Integer = 0 To lEdges.Count - 1
                Dim lLeft As Boolean = Not gWasLeftEdgeOnly OrElse gcSides(i) = WD.WdBorderType.wdBorderLeft
                lValues.Add(If(lLeft, EdgeLook(lEdges(i)), {gcHighlightEdgeNA, gcHighlightEdgeNA, gcHighlightEdgeNA, gcHighlightEdgeNA}))
                If lLeft Then SetEdgeLook(lEdges(i), {CStr(lColor), CStr(gcBorderLineStyle), CStr(gcBorderLinewidth), CStr(True)})
            Next
            vDoc.Variables.Add(lName, Join(Enumerable.Range(0, 4).Select(Function(p) gcTags(p) & Join(lValues.Select(Function(v) v(p)).ToArray(), mConst.dmBorderSideDelim)).ToArray(), mConst.dmBorderGroupDelim))
        Else
            Dim lGroups() As String = Split(lSaved.Value, mConst.dmBorderGroupDelim)
            For i As Integer = 0 To lEdges.Count - 1
                Dim lLook() As String = Enumerable.Range(0, 4).Select(Function(p) Split(Mid(lGroups(p), gcTags(p).Length + 1), mConst.dmBorderSideDelim)(i)).ToArray()
                If lLook(0) <> gcHighlightEdgeNA Then SetEdgeLook(lEdges(i), lLook)
            Next
            lSaved.Delete()
            LoadedTableHighlights = True
        End If
    End Sub

    ''' <summary>A border's or an outline's colour, style, width and visibility (an outline has no style).</summary>
    Private Shared Function EdgeLook(ByVal vEdge As Object) As String()
        If TypeOf vEdge Is WD.Border Then Return {CStr(CInt(vEdge.Color)), CStr(CInt(vEdge.LineStyle)), CStr(CInt(vEdge.LineWidth)), CStr(vEdge.Visible)}
        Return {CStr(vEdge.ForeColor.RGB), gcHighlightEdgeNA, CStr(CInt(vEdge.Weight * 8)), CStr(CInt(vEdge.Visible) <> 0)}
    End Function

    ''' <summary>Gives a border or an outline the look EdgeLook reads (widths in eighths of a point).</summary>
    Private Shared Sub SetEdgeLook(ByVal vEdge As Object, ByVal vLook() As String)
        If TypeOf vEdge Is WD.Border Then
            vEdge.Color = CInt(vLook(0))
            vEdge.LineStyle = CInt(vLook(1))
            vEdge.LineWidth = CInt(vLook(2))
            vEdge.Visible = CBool(vLook(3))
        Else
            vEdge.ForeColor.RGB = CInt(vLook(0))
            vEdge.Weight = CInt(vLook(2)) / 8
            vEdge.Visible = If(CBool(vLook(3)), Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse)
        End If
    End Sub

End Class
