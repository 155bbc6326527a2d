Imports DMLinkLibB
Imports EvtaTra
Class diDMLinkLib
  Inherits DisposableBase

  Private gPublic As iLinkLibPublic, gConst As iLinkLibConst, gProduct As iLinkLibProduct, gAppConn As iAppConn

  ''' <summary>
  ''' Unregisters the product on disposal; gPublic must already be set, otherwise this call raises a
  ''' NullReferenceException.
  ''' </summary>
  Protected Overrides Sub OnDispose()
    gPublic.RemoveProduct("SourceDocumentManager")
  End Sub
End Class
