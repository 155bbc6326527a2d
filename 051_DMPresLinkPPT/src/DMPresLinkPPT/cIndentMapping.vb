' Records paragraph indents of a PowerPoint shape by indent level and writes them back onto the
' paragraphs of a shape. ReadFromShape walks the paragraphs in order and keeps the first readable
' setting for each level. ApplyToShape walks the target's paragraphs and writes the stored setting
' for every paragraph whose level has an entry. The actual reading and writing go through
' IndentMappingUnsafeHelper, by shape and paragraph index. Both methods do nothing for a null
' shape, a shape without a text frame, or a frame without text.
Imports Microsoft.Office.Interop
Imports System.Collections.Generic
Imports System.Runtime.InteropServices.Marshal

Namespace DMPresLinkPPT

''' <summary>
''' Keyed by paragraph IndentLevel, so it holds at most one IndentSetting per level.
''' </summary>
Public Class IndentMapping
    Inherits Dictionary(Of Integer, IndentSetting)

    ' reads the indent settings of all paragraphs in the shape and assigns to the object
    Public Sub ReadFromShape(ByVal target As PowerPoint.Shape)
        If target Is Nothing Then Return
        If Not target.HasTextFrame Then Return
        If Not target.TextFrame.HasText Then Return

        Dim rng As PowerPoint.TextRange = target.TextFrame.TextRange
        ' Paragraphs(-1, -1) returns all paragraphs, and its Count bounds the 1-based loop below.
        Dim pc As Integer = rng.Paragraphs(-1, -1).Count

        For i As Integer = 1 To pc
            Dim para As PowerPoint.TextRange = rng.Paragraphs(i, -1)

            ' if the indent setting already exists then skip reading
            If Me.ContainsKey(para.IndentLevel) Then Continue For

            Dim mapping As IndentSetting
            ' The entry is added only when the helper reports success, so a failed read leaves
            ' that level open for a later paragraph of the same level.
            If IndentMappingUnsafeHelper.GetIndentFromParagraph(target, i, mapping) Then
                Me.Add(para.IndentLevel, mapping)
            End If
        Next
    End Sub

    ' stores indent value in a ShapeTag
    Public Sub ApplyToShape(ByVal target As PowerPoint.Shape)
        If target Is Nothing Then Return
        If Not target.HasTextFrame Then Return
        If Not target.TextFrame.HasText Then Return

        Dim rng As PowerPoint.TextRange = target.TextFrame.TextRange
        Dim pc As Integer = rng.Paragraphs(-1, -1).Count

        ' set the indent property for each paragraph
        For i As Integer = 1 To pc
            Dim para As PowerPoint.TextRange = rng.Paragraphs(i, -1)
            If Me.ContainsKey(para.IndentLevel) Then
                ' Paragraphs whose level has no entry keep their current indents.
                IndentMappingUnsafeHelper.SetIndentToParagraph(target, i, Me.Item(para.IndentLevel))
            End If
        Next
    End Sub

End Class

''' <summary>
''' Pair of first-line and left indent values, stored per indent level in IndentMapping.
''' </summary>
Public Structure IndentSetting

    Public Sub New(ByVal vFirstLineIndent As Double, ByVal vLeftIndent As Double)
        FirstLineIndent = vFirstLineIndent
        LeftIndent = vLeftIndent
    End Sub

    Public FirstLineIndent As Double
    Public LeftIndent As Double

End Structure

End Namespace
