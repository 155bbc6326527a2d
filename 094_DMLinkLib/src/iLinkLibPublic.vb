Imports BelreVo.Interop
Public Class iLinkLibPublic
    ''' <summary>
    ''' Public entry point, because the mDom module is Friend by default.
    ''' </summary>
    Public Function CreateLocateSourceVersionResolver() As LinkHealing.ILocateSourceVersionResolver
        Return mDom.CreateLocateSourceVersionResolver()
    End Function
End Class
