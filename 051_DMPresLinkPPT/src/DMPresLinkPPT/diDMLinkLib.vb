
' Lazily creates and caches link-library objects, returning the same instance each call unless
' vNew asks for a fresh one. Disposing removes a product registration through the public object
' and swallows any error, including when it was never created.
Namespace DMPresLinkPPT
Friend Class diDMLinkLib
    Inherits EvtaTra.DisposableBase
    '
    Private gPublic As DMLinkLib.iLinkLibPublic
    Private gConst As DMLinkLib.iLinkLibConst
    Private gProduct As DMLinkLib.iLinkLibProduct
    Private gSettings As DMLinkLib.iSettings
    Private gTools As DMLinkLib.iTools

    Public Function iPublic(Optional vNew As Boolean = False) As DMLinkLib.iLinkLibPublic
        If vNew OrElse gPublic Is Nothing Then gPublic = New DMLinkLib.iLinkLibPublic
        Return gPublic
    End Function

    Public Function iConst(Optional vNew As Boolean = False) As DMLinkLib.iLinkLibConst
        If vNew OrElse gConst Is Nothing Then gConst = New DMLinkLib.iLinkLibConst
        Return gConst
    End Function

    Protected Overrides Sub OnDispose()
        Try
            gPublic.RemoveProduct("PresLink")
        Catch
        End Try
    End Sub

End Class
End Namespace
