' Fetches a page's text over HTTP, returning success and putting the text in rHtml.
Imports System.Net
Imports System.IO
Imports EvtaTra.Utilities

Public Class iHTTP

    Private Function TryGetHtmlVieWebRequest(vURL As String, ByRef rHtml As String) As Boolean
        Try
            ' Or adds TLS 1.2 to the process-wide protocols, keeping those already on.
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
            Dim req As HttpWebRequest = WebRequest.Create(vURL)
            Dim resp As HttpWebResponse = req.GetResponse
            ' Error statuses throw from GetResponse, so they return False through the catch.
            If resp.StatusCode >= 200 AndAlso resp.StatusCode < 299 Then
                Using sr As New StreamReader(resp.GetResponseStream)
                    rHtml = sr.ReadToEnd()
                    Return True
                End Using

            End If
        Catch ex As Exception
            Return False


        End Try
    End Function

End Class
