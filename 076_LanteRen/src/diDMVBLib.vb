Imports VB = Microsoft.VisualBasic

''' <summary>
''' Creates DMVBLibB helper objects on demand, keeping each in its own field and returning that
''' stored instance unless the caller asks for a new one. Disposal removes the "PresLink" product
''' through gPublic.
''' </summary>
<CLSCompliant(False)> _
Friend Class diDMVBLib
    Inherits EvtaTra.DisposableBase

    Dim gPublic As DMVBLibB.iVBLibPublic2
    Dim gApp As DMVBLibB.iApp
    Dim gConst As DMVBLibB.iVBLibConst
    Dim gConst2 As DMVBLibB.iVBLibConst2
    Dim gDate As DMVBLibB.iDate
    Dim gDate2 As DMVBLibB.iDate2
    Dim gDocProp As DMVBLibB.iDocProp
    Dim gFile As DMVBLibB.iFile
    Dim gGUID As DMVBLibB.iGUID
    Dim gProduct As DMVBLibB.iVBLibProduct
    Dim gProduct2 As DMVBLibB.iVBLibProduct2
    Dim gHTTP As DMVBLibB.iHTTP
    Dim gRegistry As DMVBLibB.iRegistry
    Dim gScreen As DMVBLibB.iScreen
    Dim gSort As DMVBLibB.iSort
    Dim gSort2 As DMVBLibB.iSort2
    Dim gString As DMVBLibB.iString
    Dim gStdUnits As DMVBLibB.iStdUnits
    Dim gWinAPI As DMVBLibB.iWinAPI
    Dim gXML As DMVBLibB.iXML
    Dim gFileLocations As DMVBLibB.iFileLocations

    ''' <summary>
    ''' Example: two calls to iConst() return one object. iConst(True) then replaces it, so a
    ''' following iConst() returns the newer object, not the first.
    ''' </summary>
    Public Function iConst(Optional vNew As Boolean = False) As DMVBLibB.iVBLibConst
        If vNew OrElse gConst Is Nothing Then gConst = New DMVBLibB.iVBLibConst
        Return gConst
    End Function

    Public Function iConst2(Optional vNew As Boolean = False) As DMVBLibB.iVBLibConst2
        If vNew OrElse gConst2 Is Nothing Then gConst2 = New DMVBLibB.iVBLibConst2
        Return gConst2
    End Function

    ''' <summary>
    ''' Same rule as iConst. The field starts as Nothing, so the first call always constructs an
    ''' object.
    ''' </summary>
    Public Function iFile(Optional vNew As Boolean = False) As DMVBLibB.iFile
        If vNew OrElse gFile Is Nothing Then gFile = New DMVBLibB.iFile
        Return gFile
    End Function

    ''' <summary>
    ''' Only the iVBLibProduct object is kept here. gProduct2 is a separate field that this method
    ''' never reads or sets.
    ''' </summary>
    Public Function iProduct(Optional vNew As Boolean = False) As DMVBLibB.iVBLibProduct
        If vNew OrElse gProduct Is Nothing Then gProduct = New DMVBLibB.iVBLibProduct
        Return gProduct
    End Function

    Protected Overrides Sub OnDispose()
        Try
            ' Removes the same "PresLink" product name that diDMLinkLib uses. If gPublic was never
            ' assigned, the call fails and the bare Catch absorbs it, so disposal never throws.
            gPublic.RemoveProduct("PresLink")
        Catch
        End Try
    End Sub

End Class
