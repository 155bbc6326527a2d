' Creates one instance each of the link library's public, constant, app-connection and location
' objects and holds them for this object's lifetime, exposing them through read-only properties.
' Only the public object is initialised, through NewPublic. Disposal removes the
' SourceDocumentManager product from that public object.
Imports DMLinkLibB
Imports EvtaTra
Class diDMLinkLib
  Inherits DisposableBase

  Private gPublic As iLinkLibPublic, gConst As iLinkLibConst, gProduct As iLinkLibProduct, gAppConn As iAppConn

  Private gLocation As iLocation

  ''' <summary>Loads the link library for the browser add-on (its product list, once).</summary>
  Public Sub New()
    gPublic = New iLinkLibPublic
    ' Called right after construction, before any property hands gPublic out.
    gPublic.NewPublic(Nothing)
    gConst = New iLinkLibConst
    gAppConn = New iAppConn
    gLocation = New iLocation
  End Sub

  Public ReadOnly Property iPublic() As iLinkLibPublic
    Get
      Return gPublic
    End Get
  End Property

  Public ReadOnly Property iConst() As iLinkLibConst
    Get
      Return gConst
    End Get
  End Property

  Public ReadOnly Property iAppConn() As iAppConn
    Get
      Return gAppConn
    End Get
  End Property

  Public ReadOnly Property iLocation() As iLocation
    Get
      Return gLocation
    End Get
  End Property

  Protected Overrides Sub OnDispose()
    gPublic.RemoveProduct("SourceDocumentManager")
  End Sub
End Class
