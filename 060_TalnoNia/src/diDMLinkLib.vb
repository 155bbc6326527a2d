Imports DMLinkLib
Imports EvtaTra

Friend Class diDMLinkLib
    Inherits DisposableBase

    Dim gPublic As DMLinkLib.iLinkLibPublic
    Dim gConst As DMLinkLib.iLinkLibConst
    Dim gProduct As DMLinkLib.iLinkLibProduct
    Dim gSettings As DMLinkLib.iSettings
    Dim gTools As DMLinkLib.iTools

    ''' <summary>
    ''' Unregisters the product on dispose. Any exception is ignored, so disposal still completes.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        Try
            gPublic.RemoveProduct("PresLinkXL")
        Catch ignore As Exception
        End Try
    End Sub
End Class
