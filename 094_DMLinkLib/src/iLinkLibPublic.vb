Imports BelreVo.Interop
Public Class iLinkLibPublic
    ''' <summary>
    ''' Public entry point, because the mDom module is Friend by default.
    ''' </summary>
    Public Function CreateLocateSourceVersionResolver() As LinkHealing.ILocateSourceVersionResolver
        Return mDom.CreateLocateSourceVersionResolver()
    End Function

    ''' <summary>
    ''' Takes a product (an add-in using the library) off the library's products, when it unloads.
    ''' </summary>
    Public Sub RemoveProduct(vCodeName As String)
        If mDom.LinkLibProducts IsNot Nothing AndAlso mDom.LinkLibProducts.Contains(vCodeName) Then mDom.LinkLibProducts.Remove(vCodeName)
    End Sub

    ''' <summary>
    ''' Connects the library to the DMS library once, as the link healing needs it.
    ''' </summary>
    Public Sub New()
        If mDom.oDMDMSLib Is Nothing Then
            mDom.oDMDMSLib = New diDMDMSLib
            mDom.IsDmsLibInitialized = mDom.oDMDMSLib.Create()
        End If
    End Sub
End Class
