Namespace DMPPTLib
''' <summary>
''' Has no members, so instances carry no state.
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
End Class
End Namespace
