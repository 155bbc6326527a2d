Imports DMPPTLib
Imports DMVBLibB
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT
Partial Public Class iGlobal

    ''' <summary>
    ''' Called by the ribbon: "RalroMexPowerPoint.ShowPPTFormat". The Shape Properties form
    ''' (fPPTFormat) on the selected shapes; its control shows it when shapes are selected.
    ''' </summary>
    Public Sub ShowPPTFormat()
        Try
            Using form As New fPPTFormat
                form.Init()
            End Using
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The selected shapes, in the order of the selection; empty when no shapes are selected.
    ''' </summary>
    Friend Shared Function SelectedPPTShapes() As iCollection
        Dim shapes As New iCollection
        Dim selected As ShapeRange = SafePPTCalls.TryGetSelectedShapeRange()
        If selected IsNot Nothing Then
            For i As Integer = 1 To selected.Count
                shapes.Add(selected.Item(i))
            Next
        End If
        Return shapes
    End Function

    ''' <summary>
    ''' The slides and shapes of the active template's standard slides (vStdSlides) or standard
    ''' shapes presentation, whose formats the Shape Properties form picks up; Nothing when it
    ''' can't be read.
    ''' </summary>
    Friend Shared Function StandardFormats(vStdSlides As Boolean) As StandardPresentationInfo
        EnsureTemplateLoaded(False, False)
        Dim opened, conflict As Boolean
        Dim options As New DMDMSLib.OpenDocumentOptions(True, False)
        Return If(vStdSlides, GetStandardSlidesData(options, opened, conflict), GetStandardShapesData(options, opened, conflict))
    End Function

    ''' <summary>
    ''' The shape named vShapeName on the slide vSlideID of the standard slides (vStdSlides) or
    ''' standard shapes presentation, opened hidden and read only when it isn't open.
    ''' </summary>
    Friend Shared Function StandardFormatShape(vStdSlides As Boolean, vSlideID As Integer, vShapeName As String) As Shape
        Dim opened, conflict As Boolean, message As String = ""
        Dim fileName As String = If(vStdSlides, dmFileStandardSlidesPOT(mDOM.Template.FolderPath, False), dmFileStandardShapesPOT(mDOM.Template.FolderPath, False))
        Dim pres As Presentation = mDOM.oDMPPTLib.iPres.GetPres2(fileName, mDOM.Template.FolderPath, New DMDMSLib.OpenDocumentOptions(True, False), opened, conflict, message)
        If pres Is Nothing Then
            Logger.LogError(message)
            Return Nothing
        End If
        Dim slide As Slide = SafePPTCalls.TryGetSlideByID(pres.Slides, vSlideID)
        If slide Is Nothing Then Return Nothing
        For Each shape As Shape In slide.Shapes
            If shape.Name = vShapeName Then Return shape
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Gives each of vShapes the formats picked up from vSource or, with no source, the formats
    ''' picked up last (PickupFormats). False when nothing could be picked up or applied.
    ''' </summary>
    Friend Shared Function ApplyFormats(vSource As Shape, vShapes As iCollection) As Boolean
        If vSource IsNot Nothing AndAlso Not DMPPTLib.iPPTShape.TryPickUp(vSource) Then Return False
        Try
            For Each shape As Shape In vShapes
                shape.Apply()
            Next
            Return True
        Catch ex As Exception
            Logger.LogError("Applying the picked up formats failed.", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A shape's vertical (vVertical) or horizontal position: its top or left edge, or with
    ''' vByMid its middle.
    ''' </summary>
    Friend Shared Function ShapePosition(vShape As Shape, vVertical As Boolean, vByMid As Boolean) As Single
        If vVertical Then Return vShape.Top + If(vByMid, vShape.Height / 2, 0)
        Return vShape.Left + If(vByMid, vShape.Width / 2, 0)
    End Function

    ''' <summary>
    ''' Moves a shape so that its position (ShapePosition) is vPosition.
    ''' </summary>
    Friend Shared Sub SetShapePosition(vShape As Shape, vVertical As Boolean, vByMid As Boolean, vPosition As Single)
        If vVertical Then
            vShape.Top = vPosition - If(vByMid, vShape.Height / 2, 0)
        Else
            vShape.Left = vPosition - If(vByMid, vShape.Width / 2, 0)
        End If
    End Sub

    ''' <summary>
    ''' Sets a shape's width and/or height; with vLockRatio, the one not given keeps the shape's
    ''' width/height ratio.
    ''' </summary>
    Friend Shared Sub SetShapeSize(vShape As Shape, vWidth As Single?, vHeight As Single?, vLockRatio As Boolean)
        Dim ratio As Single = vShape.Height / vShape.Width
        If vWidth.HasValue Then
            vShape.Width = vWidth.Value
            If vLockRatio AndAlso Not vHeight.HasValue Then vShape.Height = vWidth.Value * ratio
        End If
        If vHeight.HasValue Then
            vShape.Height = vHeight.Value
            If vLockRatio AndAlso Not vWidth.HasValue Then vShape.Width = vHeight.Value / ratio
        End If
    End Sub

End Class
End Namespace
