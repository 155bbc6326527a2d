' Reads shapes into a list of ShapeData paired with an integer; a Nothing result means no tuple
' was produced.
Imports System.Collections.Generic

Imports BelreVo.Office.Productivity.Core.Clients.PitchFlair.Models


Namespace DMPresLinkPPT.PitchFlair.Interfaces
Public Interface IPitchFlairShapesReader

    Function ReadShapes() As (List(Of ShapeData), Integer)?

End Interface
End Namespace
