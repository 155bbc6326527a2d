' Wraps one product's use of the VB library. Create records the product code name and makes a new
' iVBLibPublic, and OnDispose removes that code name from the library before disposing the object.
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
        ' Removal comes before Dispose so the library can still act on the product's code name.
        ' Create must have run first, since both gPublic and the name are set there.
        gPublic.RemoveProduct(gProductCodeName)
        DirectCast(gPublic, DisposableBase).Dispose()
    End Sub
    '--------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Gives the product its own VB library object; the library's state is shared by all products.
    ''' </summary>
    Public Function Create(vProductInfo As ProductInfo, vVersion As Object, vBuild As Object, ByRef rSilent As Boolean) As Boolean
        gProductCodeName = vProductInfo.CodeName
        gPublic = New iVBLibPublic
        ' Version and build are only logged; Create reports success in every case and leaves
        ' rSilent untouched.
        Logger.LogInfo($"VBLib created for {vProductInfo.CodeName} {vVersion}.{vBuild}")
        Return True
    End Function
    '--------------------------------------------------------------------------------------------
    Public ReadOnly Property iPublic() As iVBLibPublic
        Get
            Return gPublic
        End Get
    End Property
End Class
'--------------------------------------------------------------------------------------------
