Imports System
Imports System.Collections.Generic

Imports Microsoft.Office.Interop.PowerPoint


Namespace DMPresLinkPPT.ShapeTools.StackShapes
''' <summary>
''' Implementations take a sequence of PowerPoint shapes, a StackDirection and a spacing value, and
''' return an IEnumerable of Shape.
''' </summary>
Public Interface IShapesStacker

    ''' <summary>
    ''' Omitting spacing passes 0.
    ''' </summary>
    Function Stack(shapes As IEnumerable(Of Shape), direction As StackDirection, Optional spacing As Single = 0) As IEnumerable(Of Shape)

End Interface
End Namespace
