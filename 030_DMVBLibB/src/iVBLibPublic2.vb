Public Class iVBLibPublic2

    ''' <summary>
    ''' Takes a product (an add-in using the library) off the library's products, when it unloads.
    ''' </summary>
    Public Sub RemoveProduct(vCodeName As String)
        If mDOM.VBLibProducts IsNot Nothing AndAlso mDOM.VBLibProducts.Contains(vCodeName) Then mDOM.VBLibProducts.Remove(vCodeName)
    End Sub

End Class
