Imports SDMUtilities
Imports EvtaTra

''' <summary>This stores available products loaded into DM</summary>
Public Class iLinkLibProduct
    Inherits DisposableBase

    ''' <summary>The unique 4 character code name of the product</summary>
    Private gCodeName As String
	''' <summary>Friendly name of the product</summary>
    Private gName As String


    ''' <summary>
    ''' A product holds only its names: nothing to release.
    ''' </summary>
    Protected Overrides Sub OnDispose()
    End Sub
End Class
