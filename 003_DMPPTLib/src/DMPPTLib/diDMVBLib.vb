' Holds private references to DMVBLibB interface objects, one field per interface, and hands out
' its file-locations object through an accessor that creates it only when needed.
Namespace DMPPTLib
Class diDMVBLib

    Private gPublic                         As DMVBLibB.iVBLibPublic2
    Private gApp                            As DMVBLibB.iApp
    Private gConst                          As DMVBLibB.iVBLibConst
    Private gConst2                         As DMVBLibB.iVBLibConst2
    Private gDocProp                        As DMVBLibB.iDocProp
    Private gFile                           As DMVBLibB.iFile

    Private gGUID                           As DMVBLibB.iGUID
    Private gHotKeys                        As DMVBLibB.iHotKeys
    Private gHTTP                           As DMVBLibB.iHTTP

    Private gProduct                        As DMVBLibB.iVBLibProduct
    Private gRegistry                       As DMVBLibB.iRegistry
    Private gScreen                         As DMVBLibB.iScreen
    Private gSort                           As DMVBLibB.iSort
    Private gString                         As DMVBLibB.iString
    Private gString2                        As DMVBLibB.iString2
    Private gStdUnits                       As DMVBLibB.iStdUnits
    Private gWinAPI                         As DMVBLibB.iWinAPI
    ''' <summary>
    ''' Cache for iFilelocations; it stays Nothing until the first call to that function.
    ''' </summary>
    Private gFilelocations                  As DMVBLibB.iFileLocations


    ''' <summary>
    ''' Returns the cached object, creating it on the first call; passing True always builds a new
    ''' one and replaces the cache, while callers holding the old reference keep it.
    ''' </summary>
    Public Function iFilelocations(Optional vNew As Boolean = False) As DMVBLibB.iFileLocations
        If vNew OrElse gFilelocations Is Nothing Then gFilelocations = New DMVBLibB.iFileLocations
        Return gFilelocations
    End Function
End Class
End Namespace
