Imports DMPPTLib = DMPPTLib_NET.mPPTLib
Namespace DMPresLinkPPT
Friend Class diDMPPTLib
    Inherits EvtaTra.DisposableBase
    '
    Private gConst As DMPPTLib.iPPTLibConst
    Private gProduct As DMPPTLib.iPPTLibProduct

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
