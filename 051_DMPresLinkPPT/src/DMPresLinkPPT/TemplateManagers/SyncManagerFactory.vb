' Chooses the template sync manager for a server template path, based on its parsed URI type. Each
' manager is created lazily on its first request and is then reused by every later call on this
' factory. Both are built without thread-safe initialization.
Namespace DMPresLinkPPT.TemplateManagers
    Class SyncManagerFactory
        Implements ISyncManagerFactory

        Private ReadOnly _localSyncManager As Lazy(Of LocalSyncManager)
        Private ReadOnly _sharePointSyncManager As Lazy(Of SharePointSyncManager)

        Friend Sub New()
            _localSyncManager = New Lazy(Of LocalSyncManager)(False)
            _sharePointSyncManager = New Lazy(Of SharePointSyncManager)(False)
        End Sub

        ''' <summary>
        ''' Allows prebuilt or substitute lazy managers to be supplied instead of default instances.
        ''' </summary>
        Friend Sub New(
            localSyncManager As Lazy(Of LocalSyncManager),
            sharePointSyncManager As Lazy(Of SharePointSyncManager))

            _localSyncManager = localSyncManager
            _sharePointSyncManager = sharePointSyncManager
        End Sub

        Public Function GetTemplateSyncManager(
            serverTemplatePath As String) As TemplateSyncManager _
            Implements ISyncManagerFactory.GetTemplateSyncManager

            Dim tmpSrcLmUriType As DMVBLibB.Models.SrcLmUriType = _
                DMVBLibB.Models.SrcLmUriInfo.Create(serverTemplatePath).UriType

            ' SharePoint Online paths go to SharePoint, and local or UNC paths to the local manager.
            ' Any other type throws NotSupportedException.
            Select Case tmpSrcLmUriType
                Case DMVBLibB.Models.SrcLmUriType.SharePointOnlineUrl
                    ' Value creates the manager on first use, and later calls return that same
                    ' instance.
                    Return _sharePointSyncManager.Value

                Case DMVBLibB.Models.SrcLmUriType.OtherFile,
                     DMVBLibB.Models.SrcLmUriType.UncFile

                    Return _localSyncManager.Value

                Case Else
                    Throw New NotSupportedException
            End Select
        End Function
    End Class
End Namespace
