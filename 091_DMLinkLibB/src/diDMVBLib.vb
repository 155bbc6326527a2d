Imports DMVBLibB
''' <summary>
''' Each field starts as Nothing, so a call through one that was never assigned throws a
''' NullReferenceException.
''' </summary>
Friend Class diDMVBLib
    ''' <summary>
    ''' Each field caches one instance of its library type, shared by every caller of this object.
    ''' </summary>
    Private gPublic As iVBLibPublic2
    Private gConst As iVBLibConst
    Private gConst2 As iVBLibConst2
    Private gDate As iDate
    Private gDate2 As iDate2
    Private gDocProp As iDocProp
    Private gEncrypt2 As iEncrypt2
    Private gFile As iFile
    Private gGUID As iGUID
    Private gHotKeys As iHotKeys
    Private gHTTP As iHTTP
    Private gIntl As iIntl
    Private gProduct As iVBLibProduct
    Private gRegistry As iRegistry
    Private gScreen As iScreen
    Private gSort As iSort
    Private gString As iString
    Private gString2 As iString2
    Private gWinAPI As iWinAPI
    Private gWinEnum As iWinEnum
    Private gXML As iXML
    Private gFileLocations As iFileLocations

    ''' <summary>
    ''' Creates an iXML on the first call and returns that same instance afterwards. Passing vNew =
    ''' True replaces the cached instance, so callers still holding the old reference no longer see
    ''' the object that later calls return.
    ''' </summary>
    Public Function iXML(Optional vNew As Boolean = False) As iXML
        If vNew OrElse gXML Is Nothing Then gXML = New iXML
        Return gXML
    End Function

    ''' <summary>
    ''' Same caching rule as iXML: the first call or vNew = True stores a fresh iString in gString,
    ''' and any other call returns the stored one.
    ''' </summary>
    Public Function iString(Optional vNew As Boolean = False) As iString
        If vNew OrElse gString Is Nothing Then gString = New iString
        Return gString
    End Function
End Class
