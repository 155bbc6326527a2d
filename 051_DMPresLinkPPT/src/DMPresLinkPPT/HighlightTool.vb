' Marks a PowerPoint table shape by recoloring its outer frame with the link highlight color, and
' later restores the frame as it was. HighlightBorders first copies each outer edge's color, dash
' style and visibility into string tags on the shape, then paints all four edges solid and opaque.
' UnhighlightBorders reads those tags back, reapplies them and deletes them. The tags are the only
' state shared between these calls, so highlighting must come before unhighlighting, and
' IsBorderHighlighted also depends on the tags. Errors while reading or changing a border are
' logged and swallowed rather than passed to the caller.
Imports EvtaTra.Utilities
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT
Public Class HighlightTool

    ''' <summary>
    ''' Tag names under which the original look of each outer edge is kept on the shape, one per
    ''' edge and property, twelve in all; renaming them leaves tags already stored on shapes unread.
    ''' </summary>
    Private Const cOrigBorderColorLeftTag As String = "OrigBorderColorLeft"
    Private Const cOrigBorderColorRightTag As String = "OrigBorderColorRight"
    Private Const cOrigBorderColorTopTag As String = "OrigBorderColorTop"
    Private Const cOrigBorderColorBottomTag As String = "OrigBorderColorBottom"

    Private Const cOrigBorderStyleLeftTag As String = "OrigBorderStyleLeft"
    Private Const cOrigBorderStyleRightTag As String = "OrigBorderStyleRight"
    Private Const cOrigBorderStyleTopTag As String = "OrigBorderStyleTop"
    Private Const cOrigBorderStyleBottomTag As String = "OrigBorderStyleBottom"

    Private Const cOrigBorderVisibilityLeftTag As String = "OrigBorderVisibilityLeft"
    Private Const cOrigBorderVisibilityRightTag As String = "OrigBorderVisibilityRight"
    Private Const cOrigBorderVisibilityTopTag As String = "OrigBorderVisibilityTop"
    Private Const cOrigBorderVisibilityBottomTag As String = "OrigBorderVisibilityBottom"

    Public Shared Sub HighlightBorders(vShape As PowerPoint.Shape)
        ' The backup must run before any edge is repainted, because HighlightBorder overwrites
        ' exactly the color, dash style and visibility being saved.
        BackupBorderInformation(vShape)

        HighlightBorder(GetCorrespondingBorder(vShape, PowerPoint.PpBorderType.ppBorderTop))
        HighlightBorder(GetCorrespondingBorder(vShape, PowerPoint.PpBorderType.ppBorderLeft))
        HighlightBorder(GetCorrespondingBorder(vShape, PowerPoint.PpBorderType.ppBorderBottom))
        HighlightBorder(GetCorrespondingBorder(vShape, PowerPoint.PpBorderType.ppBorderRight))

        RefreshScreen(vShape)
    End Sub

    Public Shared Sub UnhighlightBorders(vShape As PowerPoint.Shape)
        ' Edges are restored from the tags before ResetBorderTags deletes them; reversing the
        ' order would leave nothing to restore from.
        UnhighlightBorder(vShape, PowerPoint.PpBorderType.ppBorderTop)
        UnhighlightBorder(vShape, PowerPoint.PpBorderType.ppBorderLeft)
        UnhighlightBorder(vShape, PowerPoint.PpBorderType.ppBorderBottom)
        UnhighlightBorder(vShape, PowerPoint.PpBorderType.ppBorderRight)

        ResetBorderTags(vShape)

        RefreshScreen(vShape)
    End Sub

    Public Shared Function IsBorderHighlighted(vShape As PowerPoint.Shape) As Boolean
        ' True only when all four edges pass; AndAlso stops at the first edge that fails, so a
        ' table with only some edges recolored counts as not highlighted.
        Return IsBorderHighlighted(vShape, PowerPoint.PpBorderType.ppBorderTop) AndAlso
               IsBorderHighlighted(vShape, PowerPoint.PpBorderType.ppBorderLeft) AndAlso
               IsBorderHighlighted(vShape, PowerPoint.PpBorderType.ppBorderBottom) AndAlso
               IsBorderHighlighted(vShape, PowerPoint.PpBorderType.ppBorderRight)
    End Function

    ''' <summary>
    ''' Values are stored as tag strings: the RGB color as its integer, the dash style as its enum
    ''' number and Visible as an MsoTriState number, e.g. "-1" for a visible edge and "0" for a
    ''' hidden one. An exception stops the rest of the backup, so tags written before it remain and
    ''' later ones are missing.
    ''' </summary>
    Private Shared Sub BackupBorderInformation(vShape As PowerPoint.Shape)
        Try
            Dim topBorder As PowerPoint.LineFormat = GetCorrespondingBorder(vShape, PowerPoint.PpBorderType.ppBorderTop)
            Dim leftBorder As PowerPoint.LineFormat = GetCorrespondingBorder(vShape, PowerPoint.PpBorderType.ppBorderLeft)
            Dim bottomBorder As PowerPoint.LineFormat = GetCorrespondingBorder(vShape, PowerPoint.PpBorderType.ppBorderBottom)
            Dim rightBorder As PowerPoint.LineFormat = GetCorrespondingBorder(vShape, PowerPoint.PpBorderType.ppBorderRight)

            vShape.Tags.Add(cOrigBorderColorTopTag, topBorder.ForeColor.RGB)
            vShape.Tags.Add(cOrigBorderColorLeftTag, leftBorder.ForeColor.RGB)
            vShape.Tags.Add(cOrigBorderColorBottomTag, bottomBorder.ForeColor.RGB)
            vShape.Tags.Add(cOrigBorderColorRightTag, rightBorder.ForeColor.RGB)

            vShape.Tags.Add(cOrigBorderStyleTopTag, topBorder.DashStyle)
            vShape.Tags.Add(cOrigBorderStyleLeftTag, leftBorder.DashStyle)
            vShape.Tags.Add(cOrigBorderStyleBottomTag, bottomBorder.DashStyle)
            vShape.Tags.Add(cOrigBorderStyleRightTag, rightBorder.DashStyle)

            vShape.Tags.Add(cOrigBorderVisibilityTopTag, topBorder.Visible)
            vShape.Tags.Add(cOrigBorderVisibilityLeftTag, leftBorder.Visible)
            vShape.Tags.Add(cOrigBorderVisibilityBottomTag, bottomBorder.Visible)
            vShape.Tags.Add(cOrigBorderVisibilityRightTag, rightBorder.Visible)
        Catch vEx As Exception
            Logger.LogError(vEx)
        End Try
    End Sub

    Private Shared Sub ResetBorderTags(vShape As PowerPoint.Shape)
        ResetBorderColorTags(vShape)
        ResetBorderStyleTags(vShape)
        ResetBorderVisibilityTags(vShape)
    End Sub

    ''' <summary>
    ''' An edge counts as highlighted only if its color backup tag is non-empty and its current
    ''' color equals LinkHighlightColor(), so a table that merely happens to use that color is not
    ''' reported until HighlightBorders has tagged it. Only the color tag is checked, not the style
    ''' or visibility tags.
    ''' </summary>
    Private Shared Function IsBorderHighlighted(vShape As PowerPoint.Shape, vBorderType As PowerPoint.PpBorderType) As Boolean
        Try
            Dim vOrigBorderColorTag As String
            If vBorderType = PowerPoint.PpBorderType.ppBorderTop Then
                vOrigBorderColorTag = vShape.Tags(cOrigBorderColorTopTag)
            ElseIf vBorderType = PowerPoint.PpBorderType.ppBorderLeft Then
                vOrigBorderColorTag = vShape.Tags(cOrigBorderColorLeftTag)
            ElseIf vBorderType = PowerPoint.PpBorderType.ppBorderBottom Then
                vOrigBorderColorTag = vShape.Tags(cOrigBorderColorBottomTag)
            ElseIf vBorderType = PowerPoint.PpBorderType.ppBorderRight Then
                vOrigBorderColorTag = vShape.Tags(cOrigBorderColorRightTag)
            End If

            Dim vBorder As PowerPoint.LineFormat = GetCorrespondingBorder(vShape, vBorderType)
            Return vOrigBorderColorTag <> "" AndAlso vBorder.ForeColor.RGB = LinkHighlightColor()

        Catch vEx As Exception
            Logger.LogError(vEx)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each outer edge comes from the cell range along that side: top from the first row, left from
    ''' the first column, bottom from the last row and right from the last column, all 1-based. For
    ''' a 3×4 table the bottom edge comes from Rows(3) and the right edge from Columns(4).
    ''' </summary>
    Private Shared Function GetCorrespondingBorder(vShape As PowerPoint.Shape, vBorderType As PowerPoint.PpBorderType) As PowerPoint.LineFormat
        Try
            If vBorderType = PowerPoint.PpBorderType.ppBorderTop Then
                Return vShape.Table.Rows(1).Cells.Borders(PowerPoint.PpBorderType.ppBorderTop)
            ElseIf vBorderType = PowerPoint.PpBorderType.ppBorderLeft Then
                Return vShape.Table.Columns(1).Cells.Borders(PowerPoint.PpBorderType.ppBorderLeft)
            ElseIf vBorderType = PowerPoint.PpBorderType.ppBorderBottom Then
                Return vShape.Table.Rows(vShape.Table.Rows.Count).Cells.Borders(PowerPoint.PpBorderType.ppBorderBottom)
            ElseIf vBorderType = PowerPoint.PpBorderType.ppBorderRight Then
                Return vShape.Table.Columns(vShape.Table.Columns.Count).Cells.Borders(PowerPoint.PpBorderType.ppBorderRight)
            End If
        Catch vEx As Exception
            Logger.LogError(vEx)
        End Try
        ' Reached when reading the table fails or the type is not one of the four sides; callers
        ' then fail on the Nothing border inside their own Try and only log it.
        Return Nothing
    End Function

    ''' <summary>
    ''' Each property is restored only when its tag holds a value, so an edge whose backup is
    ''' missing keeps the highlight color and solid style.
    ''' </summary>
    Private Shared Sub UnhighlightBorder(vShape As PowerPoint.Shape, vBorderType As PowerPoint.PpBorderType)
        Try
            Dim vOrigBorderColor As String, vOrigBorderStyle As String, vOrigBorderVisibility As String
            If vBorderType = PowerPoint.PpBorderType.ppBorderTop Then
                vOrigBorderColor = vShape.Tags(cOrigBorderColorTopTag)
                vOrigBorderStyle = vShape.Tags(cOrigBorderStyleTopTag)
                vOrigBorderVisibility = vShape.Tags(cOrigBorderVisibilityTopTag)
            ElseIf vBorderType = PowerPoint.PpBorderType.ppBorderLeft Then
                vOrigBorderColor = vShape.Tags(cOrigBorderColorLeftTag)
                vOrigBorderStyle = vShape.Tags(cOrigBorderStyleLeftTag)
                vOrigBorderVisibility = vShape.Tags(cOrigBorderVisibilityLeftTag)
            ElseIf vBorderType = PowerPoint.PpBorderType.ppBorderBottom Then
                vOrigBorderColor = vShape.Tags(cOrigBorderColorBottomTag)
                vOrigBorderStyle = vShape.Tags(cOrigBorderStyleBottomTag)
                vOrigBorderVisibility = vShape.Tags(cOrigBorderVisibilityBottomTag)
            ElseIf vBorderType = PowerPoint.PpBorderType.ppBorderRight Then
                vOrigBorderColor = vShape.Tags(cOrigBorderColorRightTag)
                vOrigBorderStyle = vShape.Tags(cOrigBorderStyleRightTag)
                vOrigBorderVisibility = vShape.Tags(cOrigBorderVisibilityRightTag)
            End If
            Dim vBorder As PowerPoint.LineFormat = GetCorrespondingBorder(vShape, vBorderType)

            If vOrigBorderColor <> "" Then
                ' CInt turns the stored integer string, e.g. "255", back into the same RGB value
                ' that was read during the backup.
                vBorder.ForeColor.RGB = CInt(vOrigBorderColor)
            End If

            If vOrigBorderStyle <> "" Then
                vBorder.DashStyle = CInt(vOrigBorderStyle)
            End If

            ' Visibility is restored through Transparency rather than Visible: a saved value other
            ' than -1 (msoTrue), e.g. "0" for a hidden edge, makes the edge fully transparent
            ' again, while "-1" keeps the zero transparency set during highlighting.
            If vOrigBorderVisibility <> "" AndAlso CDbl(vOrigBorderVisibility) <> -1 Then
                vBorder.Transparency = 1
            End If
        Catch vEx As Exception
            Logger.LogError(vEx)
        End Try
    End Sub

    ''' <summary>
    ''' After these deletions the color tags read as empty, so IsBorderHighlighted returns False for
    ''' the shape.
    ''' </summary>
    Private Shared Sub ResetBorderColorTags(vShape As PowerPoint.Shape)
        vShape.Tags.Delete(cOrigBorderColorTopTag)
        vShape.Tags.Delete(cOrigBorderColorLeftTag)
        vShape.Tags.Delete(cOrigBorderColorBottomTag)
        vShape.Tags.Delete(cOrigBorderColorRightTag)
    End Sub

    Private Shared Sub ResetBorderStyleTags(vShape As PowerPoint.Shape)
        vShape.Tags.Delete(cOrigBorderStyleTopTag)
        vShape.Tags.Delete(cOrigBorderStyleLeftTag)
        vShape.Tags.Delete(cOrigBorderStyleBottomTag)
        vShape.Tags.Delete(cOrigBorderStyleRightTag)
    End Sub

    Private Shared Sub ResetBorderVisibilityTags(vShape As PowerPoint.Shape)
        vShape.Tags.Delete(cOrigBorderVisibilityTopTag)
        vShape.Tags.Delete(cOrigBorderVisibilityLeftTag)
        vShape.Tags.Delete(cOrigBorderVisibilityBottomTag)
        vShape.Tags.Delete(cOrigBorderVisibilityRightTag)
    End Sub

    ''' <summary>
    ''' A solid dash and zero transparency make the edge show in the highlight color even if it was
    ''' dashed or hidden before.
    ''' </summary>
    Private Shared Sub HighlightBorder(vBorder As PowerPoint.LineFormat)
        Try
            vBorder.DashStyle = Microsoft.Office.Core.MsoLineDashStyle.msoLineSolid
            vBorder.ForeColor.RGB = LinkHighlightColor()
            vBorder.Transparency = 0
        Catch vEx As Exception
            Logger.LogError(vEx)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only on Office 2010, and only when the shape's slide is the first slide of the active
    ''' window's selection. In that case the zoom is raised by one and lowered back, which leaves
    ''' the zoom value unchanged while making the view redraw the edited borders.
    ''' </summary>
    Private Shared Sub RefreshScreen(vShape As PowerPoint.Shape)
        If DMVBLibB.VersionUtility.IsOffice2010(mDOM.HostApp.Version) AndAlso vShape.Parent Is mDOM.HostApp.ActiveWindow.Selection.SlideRange(1) Then
            mDOM.HostApp.ActiveWindow.View.Zoom = mDOM.HostApp.ActiveWindow.View.Zoom + 1
            mDOM.HostApp.ActiveWindow.View.Zoom = mDOM.HostApp.ActiveWindow.View.Zoom - 1
        End If
    End Sub
End Class
End Namespace
