' Wraps the link library's public object, created along with this wrapper, and removes a product
' registration from it on disposal.
Imports DMLinkLibB
Imports EvtaTra

Friend Class diDMLinkLib
    Inherits DisposableBase

    Private gPublic As iLinkLibPublic
    Private gConst As iLinkLibConst
    Private gProduct As iLinkLibProduct
    Private gAppConn As iAppConn
    Private gLocation As iLocation

	Protected Overrides Sub OnDispose()
		' Removal happens only through disposal, so the registration stays until this object is
		' disposed.
		gPublic.RemoveProduct("SourceDocumentManager")
	End Sub

    Public Sub New()
        gPublic = New iLinkLibPublic
    End Sub

    ''' <summary>The link library's public object (its settings storage, its products).</summary>
    Public ReadOnly Property iPublic As iLinkLibPublic
        Get
            Return gPublic
        End Get
    End Property
End Class
