' Refreshes linked items for a set of shape references, taking refresh options and returning a
' result object built from PrimitivesApi types.
Imports DMInterfaces.Pitchbook.Models

Namespace DMPresLinkPPT
Public Interface IUpdateLinksForOIRemote
    Function UpdateLinkItemsForOIRemote(shapes As PrimitivesApi.ShapeRef(), options As PrimitivesApi.RefreshShapeLinksOptions) As PrimitivesApi.RefreshShapeLinksResult
End Interface
End Namespace
