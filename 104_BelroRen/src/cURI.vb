''' <summary>
''' Stores a URI string and classifies it on every read of URIType as a web address, a UNC path or a
''' file-system path.
''' </summary>
Public Class cURI

    Private gURI As String ' local copy

#Region "IURI Methods"

    Public ReadOnly Property URI() As String
        Get
            Return gURI
        End Get
    End Property

    Public ReadOnly Property URIType() As dmURIType
        Get
            Return GetURIType(gURI)
        End Get
    End Property

    <System.Diagnostics.DebuggerStepThrough()>
    Private Function GetPathFromFilespec(ByVal vFilespec As String) As String

        On Error GoTo ErrHandler

        Dim vPath As Object
        vPath = System.IO.Path.GetDirectoryName(vFilespec)
        If vPath Is Nothing Then
            GetPathFromFilespec = vFilespec
        Else
            GetPathFromFilespec = vPath
        End If

        Exit Function

ErrHandler:
        GetPathFromFilespec = vFilespec

    End Function

#End Region

    ''' <summary>
    ''' A web address, a UNC path (\\server\share...), else a path of the file system.
    ''' </summary>
    Private Shared Function GetURIType(ByVal vURI As String) As dmURIType
        ' Checks run in order, so a value that qualifies as a URL is never reported as UNC, and
        ' anything matching neither check counts as a file-system path.
        If DMUtilities.Win.PathIsURL(vURI) Then Return dmURIType.dmURITypeURL
        If DMUtilities.Win.PathIsUNC(vURI) Then Return dmURIType.dmURITypeUNC
        Return dmURIType.dmURITypeWinFS
    End Function

    Public Enum dmURIType
        dmURITypeWinFS
        dmURITypeUNC
        dmURITypeURL
    End Enum

End Class
