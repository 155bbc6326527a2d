Option Strict On
Option Explicit On
Imports GaldaTro
Imports EvtaTra
Imports EvtaTra.Utilities

'--------------------------------------------------------------------------------------------
Partial Friend Class diDMXLLib : Inherits DisposableBase
    '--------------------------------------------------------------------------------------------
    Private gProductCodeName As String
    Private gConst As iXLLibConst
    Private gProduct As iXLLibProduct
    '--------------------------------------------------------------------------------------------
    Protected Overrides Sub OnDispose()
        ' CleanupProduct goes through MainThreadExecutor.SyncExecute. Any exception it raises is
        ' discarded, so disposing never throws from here.
        Try
            MainThreadExecutor.SyncExecute(AddressOf CleanupProduct)
        Catch
        End Try
    End Sub
End Class
'--------------------------------------------------------------------------------------------
