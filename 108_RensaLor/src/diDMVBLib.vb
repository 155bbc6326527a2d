Option Strict On
Option Explicit On
Imports DMVBLibB
Imports EvtaTra
Imports EvtaTra.Utilities
'--------------------------------------------------------------------------------------------
Friend Class diDMVBLib : Inherits DisposableBase
    '--------------------------------------------------------------------------------------------
    Private gProductCodeName As String
    Private gPublic As iVBLibPublic
    '--------------------------------------------------------------------------------------------
    Protected Overrides Sub OnDispose()
        ' The product is removed while the shared library is still live; doing this after Dispose
        ' would call into a disposed object.
        gPublic.RemoveProduct(gProductCodeName)
        DirectCast(gPublic, DisposableBase).Dispose()
    End Sub
End Class
'--------------------------------------------------------------------------------------------
