' Ties a PowerPoint shape to a linked text range and a source descriptor. A text range is accepted
' only when it lies inside the shape. Helpers test overlap with a selection, compare two links,
' and decide whether the shape needs converting to a text shape. Several checks are Overridable,
' so a derived class can replace the shape-dependent tests.
Imports DMXLLibB = DMXLLibB_NET.mXLLibB
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports System.Diagnostics
Imports EvtaTra
Namespace DMPresLinkPPT
Partial Friend Class cTextLink

#Region "Current Properties"

    Public Shape As PowerPoint.Shape
    Private _textRange As PowerPoint.TextRange

    ''' <summary>
    ''' Creating SrcLM and ShapeTextLinkItems here means neither is Nothing right after
    ''' construction.
    ''' </summary>
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Initialize_Renamed()
        SrcLM = New DMVBLibB.iSrcLM
        ShapeTextLinkItems = New DMVBLibB.iCollection
    End Sub

    ''' <summary>
    ''' A Nothing range or one outside Shape leaves the previous _textRange in place; ClearTextRange
    ''' is the way to reset it.
    ''' </summary>
    Public Sub SetTextRange(newTextRange As PowerPoint.TextRange)
        If (newTextRange Is Nothing) Then
            Utilities.Logger.LogError("newTextRange parameter is Nothing")
        ElseIf IsTextRangeInTextShape(newTextRange) Then
            _textRange = newTextRange
        End If
    End Sub

    Protected Overridable Function IsTextRangeInTextShape(newTextRange As PowerPoint.TextRange) As Boolean
        Return (DMPPTLib.iPPTShape.IsTextRangeInShapeObject(newTextRange, Shape))
    End Function

    Public Sub ClearTextRange()
        _textRange = Nothing
    End Sub
    Public SrcLM As DMVBLibB.iSrcLM
    Public Allocated As Boolean
    Public SlideIDOverride As Integer  'for MQ & ME Shapes

    Public ShapeTextLinkItems As DMVBLibB.iCollection
    Public OrigPathToRetain As String

#End Region

    Protected Overridable Function HasValidTextFrame() As Boolean
        Return Shape.HasTextFrame
    End Function

    Public Overridable Function GetShapeTextRange() As PowerPoint.TextRange
        Try
            Return Shape.TextFrame.TextRange
        Catch ex As Exception
            Utilities.Logger.LogError("Failed to retrieve the Shape's TextRange")
            Return Nothing
        End Try
    End Function

    Protected Function IsTextRangeInLinkedText(ByVal selectedTR As PowerPoint.TextRange) As Boolean
        If selectedTR Is Nothing Then
            Utilities.Logger.LogError("selectedTR is Nothing")
            Return False
        End If

        Dim linkedTR As PowerPoint.TextRange = Me.TextRange 'the selected link
        If linkedTR Is Nothing Then Utilities.Logger.LogError("linkedTR is Nothing") : Return False

        ' The overlap test is inclusive at both ends. With a link at start 10, length 5, a caret
        ' at 15 or a selection from 3 of length 7 both count as inside.
        Return (selectedTR.Start <= linkedTR.Start + linkedTR.Length AndAlso selectedTR.Start + selectedTR.Length >= linkedTR.Start)
    End Function

#Region "TextRange"
    Private Function GetSelectedTextRangeInLinkedShape() As PowerPoint.TextRange
        Dim targetTR As PowerPoint.TextRange = HostApp.ActiveWindow.Selection.TextRange
        If (targetTR Is Nothing) Then Return Nothing
        If Not DMPPTLib.iPPTShape.IsTextRangeInShapeObject(targetTR, Shape) Then Return Nothing
        Return targetTR
    End Function

    Private Sub SelectEndOfTextRange(targetTextRange As PowerPoint.TextRange)
        Try
            ' Characters(Length + 1, 0) is the empty position just past the last character, so
            ' selecting it puts the caret at the end.
            targetTextRange.Characters(targetTextRange.Length + 1, 0).Select()
        Catch ex As Exception
            Utilities.Logger.LogError(ex)
        End Try
    End Sub

#End Region
    Protected Overridable Function ShouldAdjustInstance(shapeOrTextLink As Object) As Boolean
        ' True for any object other than this instance.
        Return Not (shapeOrTextLink Is Me)
    End Function
    ''' <summary>
    ''' Links match when shape Id, slide index, range start and text are all equal. Any exception,
    ''' such as one from a Nothing argument, gives False.
    ''' </summary>
    <DebuggerStepThrough>
    Public Function IsSameAs(ByVal vTextLink As cTextLink)
        '
        'The purpose of this function is to determine
        'if a textlink points to the same text range
        'in the same shape in the same slide - this
        'is used when a syncronization is run.
        '
        Dim lReturnVal As Boolean
        '
        Try
            '
            With vTextLink
                '
                lReturnVal = _
                    .Shape.Id = Shape.Id AndAlso _
                    .Slide.SlideIndex = Slide.SlideIndex AndAlso _
                    .TextRange.Start = TextRange.Start AndAlso _
                    .TextRange.Text = TextRange.Text
            End With
        Catch ex As Exception
            lReturnVal = False
        End Try
        '
        IsSameAs = lReturnVal
        '
    End Function

    Protected Overridable Function ShouldConvertToTextShape() As Boolean
        ' A Nothing shape or one without a text frame both call for conversion.
        If Shape Is Nothing Then
            Utilities.Logger.LogDebug("Shape is Nothing. Converting to text shape.")
            Return True
        End If

        If Not Shape.HasTextFrame Then
            Utilities.Logger.LogDebug("Shape has no TextFrame. Converting to text shape.")
            Return True
        End If

        Return False
    End Function


End Class
End Namespace
