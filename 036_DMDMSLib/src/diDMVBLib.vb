''' <summary>
''' The constructor assigns none of these interface references, so every field is Nothing after
''' construction.
''' </summary>
Friend Class diDMVBLib

    ''' <summary>
    ''' Each field caches one library interface object, and iString fills gString on first use.
    ''' </summary>
    Private gPublic As DMVBLibB.iVBLibPublic2
    Private gApp As DMVBLibB.iApp
    Private gConst As DMVBLibB.iVBLibConst
    Private gConst2 As DMVBLibB.iVBLibConst2
    Private gDate As DMVBLibB.iDate
    Private gDate2 As DMVBLibB.iDate2
    Private gDocProp As DMVBLibB.iDocProp
    Private gFile As DMVBLibB.iFile
    Private gGUID As DMVBLibB.iGUID
    Private gHotKeys As DMVBLibB.iHotKeys
    Private gProduct As DMVBLibB.iVBLibProduct
    Private gRegistry As DMVBLibB.iRegistry
    Private gScreen As DMVBLibB.iScreen
    Private gSort As DMVBLibB.iSort
    Private gSort2 As DMVBLibB.iSort2
    Private gStdUnits As DMVBLibB.iStdUnits
    Private gString As DMVBLibB.iString
    Private gString2 As DMVBLibB.iString2
    Private gWinAPI As DMVBLibB.iWinAPI

    Public Sub New()

    End Sub


    ''' <summary>
    ''' Calling iString() twice returns the same cached object; passing True builds a fresh one,
    ''' which replaces the cache, so later calls get that new instance.
    ''' </summary>
    Public Function iString(Optional vNew As Boolean = False) As DMVBLibB.iString
        ' When vNew is True, OrElse skips the Nothing test and a new object is always created.
        If vNew OrElse gString Is Nothing Then gString = New DMVBLibB.iString
        Return gString
    End Function
End Class
