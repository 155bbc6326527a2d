' Contract for fitting shapes from a source presentation into a placeholder on a target slide. Fit
' yields pairs mapping each source index to its target index. Two properties describe the
' placeholder type it handles and whether source shapes must be grouped beforehand.
Imports System.Collections.Generic

Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint


Namespace DMPresLinkPPT.Interfaces
Public Interface IPlaceholderFitter

    ReadOnly Property PlaceholderType As MsoShapeType?

    ReadOnly Property SourceShapesMustBePreGrouped As Boolean

    Function Fit(sourcePresentation As Presentation, targetPresentation As Presentation, targetSlide As Slide, targetPlaceholder As Shape, rootShapesWereGrouped As Boolean) As IEnumerable(Of (sourceIndex As Integer, targetIndex As Integer))

End Interface
End Namespace
