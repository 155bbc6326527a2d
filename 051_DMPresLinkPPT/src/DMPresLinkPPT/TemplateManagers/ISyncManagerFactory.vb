' Friend factory that builds a template sync manager for a given server template path.
Namespace DMPresLinkPPT.TemplateManagers
Friend Interface ISyncManagerFactory
    Function GetTemplateSyncManager(serverTemplatePath As String) As TemplateSyncManager
End Interface
End Namespace
