Imports System.Drawing
Imports EvtaTra.Utilities
Imports Microsoft
Imports Microsoft.Office.Interop

Namespace DMPPTLib
''' <summary>
''' This class handles adding a microsoft office shape glow effect to a collection of shapes, effectively highlighting them.
''' The glow effect is removed when this class is disposed.
''' </summary>
Public Class ShapesGlowHighlighter
    Implements IDisposable
    
    ''' <summary>
    ''' The default highlight color is red.
    ''' </summary>
    Friend Shared ReadOnly DefaultHighlightColor As Color = Color.Red

    ''' <summary>
    ''' The default radius of the glow effect, for Microsoft office the maximum radius of the effect is 300.
    ''' </summary>
    Friend Const DefaultHighlightRadius As Single = 5.0F

    ''' <summary>
    ''' The default transparency of the glow effect from 0 - 1,
    ''' anything smaller than 0 assigned to a <see cref="Microsoft.Office.Interop.PowerPoint.Shape.Glow"/> will keep it untouched.
    ''' </summary>
    Friend Const DefaultHighlightTransparency As Single = 0F

    ''' <summary>
    ''' Represents a glow effect.
    ''' </summary>
    Private Structure GlowEffect
        ''' <summary>
        ''' OLE color from ColorTranslator.ToOle, stored as blue-green-red. Color.Red gives 255
        ''' (&amp;H0000FF).
        ''' </summary>
        Public ReadOnly Rgb As Integer
        Public ReadOnly Radius As Single
        ''' <summary>
        ''' A value below 0 leaves the shape's glow transparency unchanged when applied.
        ''' </summary>
        Public ReadOnly Transparency As Single

        Sub New(ByVal rgb As Integer, ByVal radius As Single, ByVal transparency As Single)
            Me.Rgb = rgb
            Me.Radius = radius
            Me.Transparency = transparency
        End Sub
    End Structure

    ''' <summary>
    ''' Used to store a shape's glow and the original glow effect.
    ''' The original glow is stored so that when this object is disposed the original glow effects on all the highlighted shapes can be restored.
    ''' </summary>
    Private class ShapeGlowOriginalGlowEffectPair
        Public ReadOnly ShapeGlow As Office.Core.GlowFormat
        Public ReadOnly OriginalGlowEffect As GlowEffect

        Sub New(ByVal shapeGlow As Office.Core.GlowFormat, ByVal originalGlowEffect As GlowEffect)
            Me.ShapeGlow = shapeGlow
            Me.OriginalGlowEffect = originalGlowEffect
        End Sub
    End Class

    ''' <summary>
    ''' One pair per shape, captured before any glow is changed; Restore writes each original back.
    ''' </summary>
    Private ReadOnly _shapeGlowOriginalGlowEffectPairs As List(Of ShapeGlowOriginalGlowEffectPair)

    ''' <summary>
    ''' Select is lazy, so ToList is what reads every glow's current values now, before Highlight
    ''' changes anything. Without it, Dispose would restore the highlight values instead.
    ''' </summary>
    Private Sub New(ByVal shapeGlows As IEnumerable(Of Office.Core.GlowFormat))
        ' Get all of the shapes' original glow effect.
        _shapeGlowOriginalGlowEffectPairs = shapeGlows.Select(Function(glow) New ShapeGlowOriginalGlowEffectPair(glow,
            New GlowEffect(glow.Color.RGB, glow.Radius, glow.Transparency))
            ).ToList
    End Sub

    ''' <summary>
    ''' Highlights the given shapes with the provided glow effect.
    ''' </summary>
    ''' <param name="shapes">The shapes to highlight.</param>
    ''' <param name="color">The glow's color, defaults to <see cref="DefaultHighlightColor"/></param>
    ''' <param name="radius">The glow's radius (Max: 300), defaults to <see cref="DefaultHighlightRadius"/></param>
    ''' <param name="transparency">The glow's transparency (0 - 1), anything smaller than 0 will keep the shape's original transparency , defaults to <see cref="DefaultHighlightTransparency"/></param>
    ''' <returns>An <see cref="IDisposable"/> that removes the glow effect when disposed.</returns>
    Public Shared Function Highlight(shapes As IEnumerable(Of PowerPoint.Shape),
                                     Optional color As Color? = Nothing,
                                     Optional radius As Single = DefaultHighlightRadius,
                                     Optional transparency As Single = DefaultHighlightTransparency) As IDisposable
        Try
            ' If no color was provided the default is picked.
            Dim highlightColor As Color = If(color.HasValue, color.Value, DefaultHighlightColor)

            ' The snapshot is taken before highlighting. If a shape is listed twice, both pairs
            ' hold its true original glow, so restoring still gives the original.
            Dim shapesGlowHighlighter =  New ShapesGlowHighlighter(shapes.Select(Function(shape) shape.Glow))
            
            ' Now that the shapes have been checkpointed with their original glow effects we create a glow effect to apply quickly to any shape.
            Dim highlightGlowEffect As New GlowEffect(ColorTranslator.ToOle(highlightColor), radius, transparency)
            
            shapesGlowHighlighter.Highlight(highlightGlowEffect)
            Return shapesGlowHighlighter
        Catch ex As Exception
            Logger.LogError("Error while trying to highlight shapes with a glow effect", ex)
            ' Rethrown, so the caller gets no IDisposable to restore with. Shapes changed before
            ' the failure keep the highlight.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Restore errors are logged and swallowed, so Dispose never throws. A failure stops the loop,
    ''' and later shapes keep the highlight. A second call writes the originals again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Restore
        Catch ex As Exception
            Logger.LogError("Error while trying to restore a shape's glow effect", ex)
        End Try
    End Sub

    Private Sub Highlight(glowEffect As GlowEffect)
        For Each shapeGlowOriginalGlowEffectPair In _shapeGlowOriginalGlowEffectPairs
            ApplyGlowEffect(glowEffect, shapeGlowOriginalGlowEffectPair.ShapeGlow)
        Next
    End Sub

    Private Sub Restore()
        For Each iShapeGlow In _shapeGlowOriginalGlowEffectPairs
            ApplyGlowEffect(iShapeGlow.OriginalGlowEffect, iShapeGlow.ShapeGlow)
        Next
    End Sub

    Private Shared Sub ApplyGlowEffect(glowEffect As GlowEffect, glow As Office.Core.GlowFormat)
        glow.Color.RGB = glowEffect.Rgb
        glow.Radius = glowEffect.Radius
        ' Radius and color are always written. Transparency is written only when it is 0 or more,
        ' so the default of 0 makes the glow fully opaque.
        If glowEffect.Transparency >= 0 Then glow.Transparency = glowEffect.Transparency
    End Sub
End Class
End Namespace
