Namespace DMPPTLib
''' <summary>
''' The library's public object: it connects the library to its PowerPoint and keeps its products.
''' </summary>
Public Class iPPTLibPublic




    ''' <summary>
    ''' Connects the library to the PowerPoint it works in (as iDMSLibPublic.Init connects the DMS
    ''' library); True once it is ready.
    ''' </summary>
    Public Function Init(ByVal vHostApp As Microsoft.Office.Interop.PowerPoint.Application) As Boolean
        If vHostApp Is Nothing Then Return False
        mDom.HostApp = vHostApp
        mDom.oPres = New iPres
        mDom.oSlide = New iSlide
        mDom.oPPTShape = New iPPTShape
        mDom.PPTLibLoaded = True
        Return True
    End Function

    Private Shared gInstance As iPPTLibPublic

    ''' <summary>The library's one public object, for callers that hold none of their own.</summary>
    Public Shared Function Instance() As iPPTLibPublic
        If gInstance Is Nothing Then gInstance = New iPPTLibPublic
        Return gInstance
    End Function

    ''' <summary>
    ''' Takes a product (an add-in using the library) off the library's products, when it unloads.
    ''' </summary>
    Public Sub RemoveProduct(vCodeName As String)
        If mDom.PPTLibProducts IsNot Nothing AndAlso mDom.PPTLibProducts.Contains(vCodeName) Then mDom.PPTLibProducts.Remove(vCodeName)
    End Sub
End Class
End Namespace
