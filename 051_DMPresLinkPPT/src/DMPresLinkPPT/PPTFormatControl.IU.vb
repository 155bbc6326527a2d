' Declares the control's presentation references, untyped shape lists, flags and numeric format
' constants; the constructor builds the designer layout before refreshing the format preview.
Option Strict Off
Imports DMVBLibB_NET.Shapes.Graphs
Imports EvtaTra
Imports EvtaTra.PPTLib_NET
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT
Partial Public Class PPTFormatControl
    Inherits BrataRex.CompatibleUserControl

    Dim gEvents As Boolean
    Dim gStdShapesPres As PowerPoint.Presentation
    Dim gStdSlidesPres As PowerPoint.Presentation
    ''' <summary>
    ''' Without an As clause these are Object, late-bound because Option Strict is Off.
    ''' </summary>
    Dim gStdSlidesShapeList
    Dim gStdShapesList
    Dim gNeedUpdate As Boolean

    Dim gActivePPTShapes As DMVBLibB.iCollection

    ''' <summary>
    ''' The &amp; suffix makes these Long values 0 to 3.
    ''' </summary>
    Const gcUserDefined = 0&
    Const gcStdSlide = 1&
    Const gcStdShape = 2&
    Const gcXLC = 3&

    Const gcPgFormat = 0&

    Sub New()
        MyBase.New()

        Me.InitializeComponent()
        ' This runs after InitializeComponent, so the designer-built controls already exist when
        ' it is called.
        UpdateFormatPreview()

    End Sub
End Class
End Namespace
