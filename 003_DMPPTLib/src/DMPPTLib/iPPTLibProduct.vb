Namespace DMPPTLib
Public Class iPPTLibProduct

    Private gCodeName As String
    Private gName As String

    ''' <summary>
    ''' AndAlso stops before reading iDMS when oDMDMSLib is Nothing. There is no As clause, so the
    ''' property returns Object.
    ''' </summary>
    Private ReadOnly Property IsDmsReferenceValid
        Get
            ' we have to check both the existance and support public property existence, otherwise
            ' if the DMDMSLib version is out of sync with DMVBLibB, we get a nasty missing property exceptions
            Return oDMDMSLib IsNot Nothing AndAlso oDMDMSLib.iDMS IsNot Nothing
        End Get
    End Property

End Class
End Namespace
