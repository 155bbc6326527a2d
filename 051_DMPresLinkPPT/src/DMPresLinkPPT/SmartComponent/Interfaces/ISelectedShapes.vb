' Returns the currently selected PowerPoint shapes as an array.
Imports Microsoft.Office.Interop.PowerPoint


Namespace DMPresLinkPPT.SmartComponent.Interfaces
Public Interface ISelectedShapes

    Function GetSelectedShapes() As Shape()

End Interface
End Namespace
