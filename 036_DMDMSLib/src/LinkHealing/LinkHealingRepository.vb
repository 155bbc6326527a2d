' Fetches the latest version of a document by passing its id and the silent flag straight to the
' injected SharePoint Online client.
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models

Namespace LinkHealing
Friend Class LinkHealingRepository
    Implements ILinkHealingRepository

    Private ReadOnly _client As ISharePointOnlineClient

    Public Sub New(ByVal client As ISharePointOnlineClient)
        _client = client
    End Sub

    Public Async Function GetLatestVersionAsync(docId As String, Optional silent As Boolean = False) As Task(Of LatestVersionFile) Implements ILinkHealingRepository.GetLatestVersionAsync
        ' Adds no handling of its own, so any failure from the client reaches the caller.
        Return Await _client.GetLatestVersionFileAsync(docId, silent)
    End Function

End Class
End Namespace
