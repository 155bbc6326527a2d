' Abstract contract for one template sync back end; TemplateManager gets an instance for each
' server template path from its factory and forwards every sync call to it.
Namespace DMPresLinkPPT.TemplateManagers

	Public MustInherit Class TemplateSyncManager
		Public MustOverride ReadOnly Property CheckServerForTemplateUpdates As Boolean

		Public MustOverride ReadOnly Property IsPublishableServerPath As Boolean

		Public MustOverride Sub UpdateTemplates(copyImages As Boolean, isCalledOnStartup As Boolean, Optional ByRef rWasCancelled As Boolean = False)

		Public MustOverride Sub PublishTemplates()

		Public MustOverride Sub BackupServerTemplate(serverTemplateFolderPath As String)

		Public MustOverride Sub UpdateMetadata()

		Public MustOverride Sub PublishMetadata(serverMetadataFolderPath As String)
	End Class

End Namespace
