Friend Partial Class cURI

    Public Enum dmURIType
        dmURITypeUnknown
        dmURITypeWinFS
        dmURITypeUNC
        dmURITypeURL
    End Enum

    Private gURI As String

#Region "Properties"

    Public ReadOnly Property URI As String
        Get
            URI = gURI
        End Get
    End Property

    Public ReadOnly Property URIType() As dmURIType
        Get
            URIType = GetURIType(gURI)
        End Get
    End Property

    ''' <summary>
    ''' Requires an absolute URI. On any parse failure it returns False and leaves rUri unchanged.
    ''' </summary>
    <DebuggerStepThrough()>
    Public Shared Function TryParseUri(ByVal vUriAddressOrFilename As String, ByRef rUri As Uri)
        Try
            rUri = New Uri(vUriAddressOrFilename)
            Return True
        Catch
            Return False
        End Try
    End Function

#End Region

End Class
