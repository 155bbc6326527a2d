Imports DMVBLibB.Models

Namespace Utils
Public Module SrcLmUriTypeUtils

    Private Const SharePointOnlineDomainSuffix As String = ".sharepoint.com"

    ''' <summary>
    ''' Classifies by scheme first, so HTTP and HTTPS addresses never reach the file checks below.
    ''' </summary>
    Public Function CreateSrcLmUriType(uri As Uri) As SrcLmUriType
        If uri.Scheme = Uri.UriSchemeHttp Or uri.Scheme = Uri.UriSchemeHttps Then
            ' A host such as "tenant.sharepoint.com" matches, but a bare "sharepoint.com" does not
            ' because the suffix includes the leading dot.
            If uri.Host.EndsWith(SharePointOnlineDomainSuffix) Then
                Return SrcLmUriType.SharePointOnlineUrl
            Else
                Return SrcLmUriType.OtherHttpUrl
            End If
        ElseIf uri.IsUnc Then
            ' UNC URIs also report IsFile, so this branch must come before the IsFile test or UNC
            ' paths would become OtherFile.
            Return SrcLmUriType.UncFile
        ElseIf uri.IsFile Then
            Return SrcLmUriType.OtherFile
        Else
            Return SrcLmUriType.Other
        End If
    End Function
End Module
End Namespace
