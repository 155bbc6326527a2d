Imports DMLinkLibB
Imports EvtaTra

Friend Class diDMLinkLib
    Inherits DisposableBase

    Private gPublic As iLinkLibPublic
    Private gConst As iLinkLibConst
    Private gProduct As iLinkLibProduct
    Private gAppConn As iAppConn
    Private gLocation As iLocation

	''' <summary>
	''' gPublic must be assigned before disposal, or this RemoveProduct call throws.
	''' </summary>
	Protected Overrides Sub OnDispose()
		gPublic.RemoveProduct("SourceDocumentManager")
	End Sub

End Class
