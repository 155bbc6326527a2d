Imports DMLinkLib = DMLinkLib_NET.mLinkLib

Namespace DMPresLinkPPT
Friend Class diDMLinkLib
    Inherits EvtaTra.DisposableBase
    '
    Private gPublic As DMLinkLib.iLinkLibPublic
    Private gConst As DMLinkLib.iLinkLibConst
    Private gProduct As DMLinkLib.iLinkLibProduct
    Private gSettings As DMLinkLib.iSettings
    Private gTools As DMLinkLib.iTools

    ''' <summary>
    ''' Unregisters this product from the shared link library. Every error is swallowed, including
    ''' gPublic being Nothing, so disposal never throws.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        Try
            gPublic.RemoveProduct("PresLink")
        Catch
        End Try
    End Sub

End Class
End Namespace
