' Gives one product access to the host's single Excel library object, held in mDOM.oDMXLLib.
' Create takes the library's constants and makes an iXLLibProduct for the product. iPublic always
' returns the shared library itself, not anything specific to the product. Disposal drops the
' product's references on the main thread.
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
        Try
            ' The cleanup runs synchronously on the main thread, and any exception there is
            ' swallowed so that disposal never throws.
            MainThreadExecutor.SyncExecute(AddressOf CleanupProduct)
        Catch
        End Try
    End Sub
    '--------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The Excel library is one for all products (mDOM.Create initialises it for the host Excel):
    ''' each product gets its constants and product object from it.
    ''' </summary>
    Public Function Create(vProductCodeName As String, vProductName As String) As Boolean
        ' Returns False before storing anything when the shared library has not been created,
        ' which makes InstantiateProduct give up.
        If mDOM.oDMXLLib Is Nothing Then Return False
        gProductCodeName = vProductCodeName
        gConst = mDOM.oDMXLLib.iConst
        gProduct = New iXLLibProduct
        Return True
    End Function
    '--------------------------------------------------------------------------------------------
    Public ReadOnly Property iPublic() As iXLLibPublic
        Get
            Return mDOM.oDMXLLib
        End Get
    End Property
    '--------------------------------------------------------------------------------------------
    Private Sub CleanupProduct()
        gProduct = Nothing
        gConst = Nothing
    End Sub
End Class
'--------------------------------------------------------------------------------------------
