' Wraps one address string and classifies it on demand. GetURIType checks in order: null or empty
' is unknown, then the Windows URL test, then the UNC test, then a drive form of a letter followed
' by a colon and backslash; anything else is unknown. For example "C:\x" gives WinFS, while "C:x"
' is too short for that test and gives unknown. URIUnencoded unescapes %-sequences, treating a
' null address as empty, and TryParseUri returns whether System.Uri accepts the text, passing the
' parsed Uri back by reference.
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


    Public Sub New(Optional ByVal vURI As String = "")
        gURI = vURI
    End Sub

    ''' <summary>
    ''' The address with its %-escapes turned back into characters.
    ''' </summary>
    Public ReadOnly Property URIUnencoded As String
        Get
            Return System.Uri.UnescapeDataString(If(gURI, ""))
        End Get
    End Property

    ''' <summary>
    ''' A web address, a UNC path (\\server\share...), a drive path (C:\...) or unknown.
    ''' </summary>
    Public Shared Function GetURIType(ByVal vURI As String) As dmURIType
        If String.IsNullOrEmpty(vURI) Then Return dmURIType.dmURITypeUnknown
        If DMUtilities.Win.PathIsURL(vURI) Then Return dmURIType.dmURITypeURL
        If DMUtilities.Win.PathIsUNC(vURI) Then Return dmURIType.dmURITypeUNC
        If vURI.Length >= 3 AndAlso Char.IsLetter(vURI(0)) AndAlso vURI.Substring(1, 2) = ":\" Then Return dmURIType.dmURITypeWinFS
        Return dmURIType.dmURITypeUnknown
    End Function
End Class
