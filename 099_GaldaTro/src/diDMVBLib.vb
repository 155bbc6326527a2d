''' <summary>
''' Hands out shared instances of DMVBLibB helper classes, each through an accessor that builds the
''' instance on first request and keeps it in a private field. Later calls return that same cached
''' object, so state set on it stays visible to every caller; passing True swaps in a fresh object
''' for all later callers too. The accessors are independent, so they can be called in any order.
''' </summary>
Public Class diDMVBLib

    'Modules
    Dim gPublic As DMVBLibB.iVBLibPublic2
    ''' <summary>
    ''' Fields declared with Dim are private to this class. None of them is assigned in this
    ''' class.
    ''' </summary>
    Dim gConst As DMVBLibB.iVBLibConst
    Dim gConst2 As DMVBLibB.iVBLibConst2
    Dim gDocProp As DMVBLibB.iDocProp
    Dim gFile As DMVBLibB.iFile
    Dim gGUID As DMVBLibB.iGUID
    Dim gHotKeys As DMVBLibB.iHotKeys
    Dim gProduct As DMVBLibB.iVBLibProduct
    Dim gScreen As DMVBLibB.iScreen
    Dim gSort As DMVBLibB.iSort
    Dim gSort2 As DMVBLibB.iSort2
    Dim gStdUnits As DMVBLibB.iStdUnits
    Dim gString As DMVBLibB.iString
    Dim gString2 As DMVBLibB.iString2
    Dim gWinAPI As DMVBLibB.iWinAPI
    Dim gXML As DMVBLibB.iXML
    Dim gFilelocations As DMVBLibB.iFileLocations

    ''' <summary>
    ''' Example: calling iConst() twice returns one object; iConst(True) then builds a new one, and
    ''' a following iConst() returns that new object, not the first.
    ''' </summary>
    Public Function iConst(Optional vNew As Boolean = False) As DMVBLibB.iVBLibConst
        If vNew OrElse gConst Is Nothing Then gConst = New DMVBLibB.iVBLibConst
        Return gConst
    End Function

    Public Function iConst2(Optional vNew As Boolean = False) As DMVBLibB.iVBLibConst2
        If vNew OrElse gConst2 Is Nothing Then gConst2 = New DMVBLibB.iVBLibConst2
        Return gConst2
    End Function

    Public Function iFile(Optional vNew As Boolean = False) As DMVBLibB.iFile
        If vNew OrElse gFile Is Nothing Then gFile = New DMVBLibB.iFile
        Return gFile
    End Function

    Public Function iProduct(Optional vNew As Boolean = False) As DMVBLibB.iVBLibProduct
        If vNew OrElse gProduct Is Nothing Then gProduct = New DMVBLibB.iVBLibProduct
        Return gProduct
    End Function

    Public Function iSort(Optional vNew As Boolean = False) As DMVBLibB.iSort
        If vNew OrElse gSort Is Nothing Then gSort = New DMVBLibB.iSort
        Return gSort
    End Function

    Public Function iString(Optional vNew As Boolean = False) As DMVBLibB.iString
        If vNew OrElse gString Is Nothing Then gString = New DMVBLibB.iString
        Return gString
    End Function

    ''' <summary>
    ''' A caller that kept a reference from an earlier call still holds the old instance after
    ''' iWinAPI(True) replaces the cached one.
    ''' </summary>
    Public Function iWinAPI(Optional vNew As Boolean = False) As DMVBLibB.iWinAPI
        If vNew OrElse gWinAPI Is Nothing Then gWinAPI = New DMVBLibB.iWinAPI
        Return gWinAPI
    End Function

End Class
