Imports System.Text.RegularExpressions
Imports mshtml
Imports BrataRex
Imports SDMUtilities
Imports DMUtilities.SDM
Imports SDMUtilities.Models.MavenURLNotations
Imports EvtaTra.Utilities

''' <summary>
''' This stores the information for the location to a source/destination document
''' </summary>
Public Class iLocation

    Private Const gcOpenFrameInfo As String = "{"

    Private Const gcCloseFrameInfo As String = "}"

    Private Const gcOpenDMSVers As String = "["

    Private Const gcCloseDMSVers As String = "]"

    Private Const gcFrameDelim As String = "@"

#Region " Get Parent Window Name "

    'for GetParentWindowName, the .name property of the window will fail
    'occasionally. in that case, ignore the error and return a null
    'string, so it won't matter whether an error is generated when we try to
    'open a DMS library login window.
    <DebuggerStepThrough()>
    Private Function GetParentWindowName(doc As HTMLDocument) As String
        Dim sName As String
        Try
            ' DebuggerStepThrough keeps the debugger from stopping in this method when the name
            ' lookup throws.
            sName = doc.parentWindow.name
        Catch ex As Exception
            Logger.LogWarning("Problem happened when trying to get the parent window name of HTMLDocument", ex, 3)
            sName = ""
        End Try
        GetParentWindowName = sName
    End Function

#End Region

#Region " Normalize Protocols "

    Private Shared Function NormalizeToHttp(vURL As String)
        Return Regex.Replace(vURL, "^https://", "http://", RegexOptions.IgnoreCase)
    End Function

#End Region

#Region " HTML Doc Information Extraction "

    Public Sub HTMLDocInfo(vHTMLDoc As mshtml.HTMLDocument,
                           Optional ByRef rDocBodyStart As String = "",
                           Optional ByRef rDocSize As Integer = 0,
                           Optional ByRef rFullInnerText As String = "",
                           Optional ByRef rLenOfDocBodyStart As Integer = 0)
        ' The body's text (spaces collapsed); its first 100 characters mark where the body starts.
        rFullInnerText = ""
        If vHTMLDoc IsNot Nothing AndAlso vHTMLDoc.body IsNot Nothing Then rFullInnerText = Trim(Regex.Replace(If(vHTMLDoc.body.innerText, ""), "\s+", " "))
        rDocSize = Len(rFullInnerText)
        rDocBodyStart = Left(rFullInnerText, 100)
        rLenOfDocBodyStart = Len(rDocBodyStart)
    End Sub

#End Region


#Region " URLs "

    ''' <summary>The page's address with its escapes (%20 ...) decoded.</summary>
    Public Function GetURLUnencoded(ByVal vHTMLDoc As HTMLDocument) As String
        If vHTMLDoc Is Nothing Then Return ""
        Return Uri.UnescapeDataString(CStr(CObj(vHTMLDoc).url))
    End Function

    ''' <summary>Two addresses of one page: http and https, case, a trailing "/" and the "#" part aside.</summary>
    Public Shared Function URLsMatch(ByVal vURL1 As String, ByVal vURL2 As String) As Boolean
        Return String.Equals(CanonicalURL(vURL1), CanonicalURL(vURL2), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function CanonicalURL(ByVal vURL As String) As String
        Dim lURL As String = NormalizeToHttp(If(vURL, ""))
        Dim lHash = lURL.IndexOf("#"c)
        If lHash >= 0 Then lURL = lURL.Substring(0, lHash)
        Return lURL.TrimEnd("/"c)
    End Function

    ''' <summary>
    ''' Shows vLocation (an address or a cached file) in the browser and gives its document; with
    ''' vWait, once the browser has loaded it.
    ''' </summary>
    Public Function NavToHTMLDoc2(ByVal vBrowser As Object, ByVal vLocation As String, ByVal vWait As Boolean,
                                  ByVal vSourceApp As iLinkLibConst.dmSourceApp, ByVal vFdsDocUrl As String) As HTMLDocument
        vBrowser.Navigate(vLocation)
        If vWait Then
            Dim lUntil = Now.AddSeconds(30)
            Do While CBool(vBrowser.Busy) AndAlso Now < lUntil
                System.Windows.Forms.Application.DoEvents()
            Loop
        End If
        Return TryCast(vBrowser.Document, HTMLDocument)
    End Function

#End Region

    ''' <summary>An address of a "page not found" answer (the browser's own or a server's 404 page).</summary>
    Public Function Is404URL(vURL As String) As Boolean
        If String.IsNullOrEmpty(vURL) Then Return False
        Return Regex.IsMatch(vURL, "^res://.*(http_404|dnserror|navcancl)|[/=]404(\.html?)?($|[?#])", RegexOptions.IgnoreCase)
    End Function
End Class
