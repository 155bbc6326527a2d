
Namespace DMPresLinkPPT
''' <summary>
''' Keeps one lazily created helper object per DMVBLibB accessor, so callers share a single instance
''' of each, and unregisters the product from that library on disposal.
''' </summary>
Friend Class diDMVBLib
    Inherits EvtaTra.DisposableBase

    ''' <summary>
    ''' Of these fields, only gPublic is used here, to unregister the product on disposal.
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
    Private gProduct As DMVBLibB.iVBLibProduct
    Private gProduct2 As DMVBLibB.iVBLibProduct2
    Private gHTTP As DMVBLibB.iHTTP
    Private gRegistry As DMVBLibB.iRegistry
    Private gScreen As DMVBLibB.iScreen
    Private gSort As DMVBLibB.iSort
    Private gFileLocations As DMVBLibB.iFileLocations

    Private gSort2 As DMVBLibB.iSort2
    Private gString As DMVBLibB.iString
    Private gStdUnits As DMVBLibB.iStdUnits
    Private gWinAPI As DMVBLibB.iWinAPI
    Private gXML As DMVBLibB.iXML

    ''' <summary>
    ''' Returns gConst, creating it only while it is Nothing; with vNew = True a fresh object
    ''' replaces it. For example, iConst() twice gives the same object, iConst(True) gives a new
    ''' one, and a later iConst() returns that new one.
    ''' </summary>
    Public Function iConst(Optional vNew As Boolean = False) As DMVBLibB.iVBLibConst
        If vNew OrElse gConst Is Nothing Then gConst = New DMVBLibB.iVBLibConst
        Return gConst
    End Function

    Public Function iConst2(Optional vNew As Boolean = False) As DMVBLibB.iVBLibConst2
        If vNew OrElse gConst2 Is Nothing Then gConst2 = New DMVBLibB.iVBLibConst2
        Return gConst2
    End Function

    Public Function iDate2(Optional vNew As Boolean = False) As DMVBLibB.iDate2
        If vNew OrElse gDate2 Is Nothing Then gDate2 = New DMVBLibB.iDate2
        Return gDate2
    End Function

    ''' <summary>
    ''' Each accessor below follows the same rule as iConst, each with its own backing field, so
    ''' asking one accessor for a new object leaves the others' cached objects in place.
    ''' </summary>
    Public Function iFile(Optional vNew As Boolean = False) As DMVBLibB.iFile
        If vNew OrElse gFile Is Nothing Then gFile = New DMVBLibB.iFile
        Return gFile
    End Function

    ''' <summary>
    ''' Objects a caller obtained before a call with vNew = True still point at the old instance,
    ''' since only the field is replaced.
    ''' </summary>
    Public Function iFileLocations(Optional vNew As Boolean = False) As DMVBLibB.iFileLocations
        If vNew OrElse gFileLocations Is Nothing Then gFileLocations = New DMVBLibB.iFileLocations
        Return gFileLocations
    End Function

    Public Function iProduct(Optional vNew As Boolean = False) As DMVBLibB.iVBLibProduct
        If vNew OrElse gProduct Is Nothing Then gProduct = New DMVBLibB.iVBLibProduct
        Return gProduct
    End Function

    Public Function iScreen(Optional vNew As Boolean = False) As DMVBLibB.iScreen
        If vNew OrElse gScreen Is Nothing Then gScreen = New DMVBLibB.iScreen
        Return gScreen
    End Function

    Public Function iStdUnits(Optional vNew As Boolean = False) As DMVBLibB.iStdUnits
        If vNew OrElse gStdUnits Is Nothing Then gStdUnits = New DMVBLibB.iStdUnits
        Return gStdUnits
    End Function

    Public Function iString(Optional vNew As Boolean = False) As DMVBLibB.iString
        If vNew OrElse gString Is Nothing Then gString = New DMVBLibB.iString
        Return gString
    End Function

    ''' <summary>
    ''' Same caching rule; repeated calls return one shared XML helper until vNew is passed.
    ''' </summary>
    Public Function iXML(Optional vNew As Boolean = False) As DMVBLibB.iXML
        If vNew OrElse gXML Is Nothing Then gXML = New DMVBLibB.iXML
        Return gXML
    End Function

    ''' <summary>
    ''' Errors, including gPublic never having been set, are swallowed so disposal never throws.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        Try
            ' Removes the same product name that diDMPPTLib removes from its library, so disposing
            ' both helper classes unregisters it from each.
            gPublic.RemoveProduct("PresLink")
        Catch
        End Try
    End Sub

End Class
End Namespace
