Imports VB = Microsoft.VisualBasic

<CLSCompliant(False)> _
Friend Class diDMLinkLib
    Inherits EvtaTra.DisposableBase

    Dim gPublic As DMLinkLib.iLinkLibPublic
    Dim gConst As DMLinkLib.iLinkLibConst
    Dim gProduct As DMLinkLib.iLinkLibProduct
    Dim gTools As DMLinkLib.iTools
    
    ''' <summary>
    ''' Unregisters the "PresLink" product when disposed; any failure is swallowed so disposal never
    ''' throws.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        Try
            gPublic.RemoveProduct("PresLink")
        Catch
        End Try
    End Sub

End Class
