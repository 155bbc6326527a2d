Namespace DMPresLinkPPT
''' <summary>
''' Gives out one cached helper object per accessor from the DMPPTLib library, and unregisters the
''' product from that library when disposed.
''' </summary>
Friend Class diDMPPTLib
    Inherits EvtaTra.DisposableBase
    '
    Private gConst As DMPPTLib.iPPTLibConst
    Private gProduct As DMPPTLib.iPPTLibProduct
    Private gPres As DMPPTLib.iPres
    Private gSlide As DMPPTLib.iSlide
    Private gPPTShape As DMPPTLib.iPPTShape

    ''' <summary>
    ''' Creates the object on first call and then returns the same one; vNew = True replaces the
    ''' cached object, so later plain calls return the new one.
    ''' </summary>
    Public Function iPres(Optional vNew As Boolean = False) As DMPPTLib.iPres
        If vNew OrElse gPres Is Nothing Then gPres = New DMPPTLib.iPres
        Return gPres
    End Function

    Public Function iSlide(Optional vNew As Boolean = False) As DMPPTLib.iSlide
        If vNew OrElse gSlide Is Nothing Then gSlide = New DMPPTLib.iSlide
        Return gSlide
    End Function

    ''' <summary>
    ''' Same caching rule as iPres and iSlide, with its own backing field.
    ''' </summary>
    Public Function iPPTShape(Optional vNew As Boolean = False) As DMPPTLib.iPPTShape
        If vNew OrElse gPPTShape Is Nothing Then gPPTShape = New DMPPTLib.iPPTShape
        Return gPPTShape
    End Function

    ''' <summary>
    ''' Uses the library's shared instance rather than a field; errors are swallowed.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        Try
            DMPPTLib.iPPTLibPublic.Instance().RemoveProduct("PresLink")
        Catch
        End Try
    End Sub

End Class
End Namespace
