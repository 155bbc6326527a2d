' Provides one shared entry point for syncing templates and metadata between a local client folder
' and a server folder. Each sync call asks the factory for a TemplateSyncManager keyed on the
' server template path, which is read afresh every time. UpdateTemplates queues usage logging on
' the WPF dispatcher, logs and rethrows failures, and records the outcome in
' LastUpdateAttemptSuccessful. The publish, backup and metadata calls log and swallow their errors
' instead. Theme-file work is passed straight to the injected theme files service.
Imports System.IO
Imports DMPresLinkPPT.Utils
Imports EvtaTra.Utilities
Imports DMUtilities
Imports DMVBLibB
Imports DMVBLibB.Interfaces

Namespace DMPresLinkPPT.TemplateManagers

	Public Class TemplateManager
        Implements ITemplateManager

        Public Enum UpdateTemplatesActionId
			LoadActiveTemplate
			RestoreDefaults
			InsertGallery
			StartAfterViewLoaded
		End Enum

		Friend Const StandardProgressBarIncrement As Double = 100.0
		''' <summary>
		''' The factory runs on the first read of Instance and builds the object through the private
		''' constructor with default dependencies; with this constructor, Lazy(Of T) runs the
		''' factory only once, even if the first reads happen at the same time.
		''' </summary>
		Private Shared ReadOnly LazyInstance As New Lazy(Of TemplateManager)(Function() New TemplateManager)
		Private ReadOnly _syncManagerFactory As ISyncManagerFactory
		Private ReadOnly _templatesFileLocations As ITemplatesFileLocations
		Private ReadOnly _themeFilesService As IThemeFilesService
		Public Shared ReadOnly Property Instance As TemplateManager
			Get
				Return LazyInstance.Value
			End Get
		End Property

		Private Shared _TemplateRootXmls As IReadOnlyCollection(Of String) = {"Settings.xml", "StdColors.xml", "VirtualFolders.xml"}
		Friend Shared ReadOnly Property TemplateRootXmls As IReadOnlyCollection(Of String)
			Get
				Return _TemplateRootXmls
			End Get
		End Property

		Private Sub New()
			Me.New(New SyncManagerFactory, mDOM.oDMVBLib.iFileLocations, New ThemeFilesService(mDOM.oDMVBLib.iFileLocations, mDOM.oDMVBLib.iXML, mDOM.oDMVBLib.iFile))
		End Sub

		''' <summary>
		''' Takes the three dependencies directly; the private constructor supplies defaults built
		''' from mDOM.oDMVBLib.
		''' </summary>
		Friend Sub New(syncManagerFactory As ISyncManagerFactory, templatesFileLocations As ITemplatesFileLocations, themeFilesService As IThemeFilesService)
			_syncManagerFactory = syncManagerFactory
			_templatesFileLocations = templatesFileLocations
			_themeFilesService = themeFilesService
		End Sub

		Public ReadOnly Property CheckServerForTemplateUpdates As Boolean
			Get
				Return GetTemplateSyncManager().CheckServerForTemplateUpdates
			End Get
		End Property

		Public ReadOnly Property ServerTemplatePath As String
			Get
				Return _templatesFileLocations.UpdatesPresLinkTemplatesPath()
			End Get
		End Property

		Public ReadOnly Property ClientTemplatePath As String
			Get
				Return _templatesFileLocations.PresLinkLocalTemplatesPath
			End Get
		End Property

		''' <summary>
		''' Joins the local template folder with mPL.ActiveTemplateName; if that name is a rooted
		''' path, Path.Combine returns the name on its own.
		''' </summary>
		Public ReadOnly Property ActiveTemplatePath As String
			Get
				Return Path.Combine(ClientTemplatePath, mPL.ActiveTemplateName)
			End Get
		End Property

		Public ReadOnly Property ServerTemplateMetadataPath As String
			Get
				Return _templatesFileLocations.UpdatesPresLinkMetadataPath()
			End Get
		End Property

		Public ReadOnly Property ClientTemplateMetadataPath As String
			Get
				Return _templatesFileLocations.PresLinkLocalMetadataPath
			End Get
		End Property

		Public ReadOnly Property IsPublishableServerPath As Boolean
			Get
				Return GetTemplateSyncManager().IsPublishableServerPath
			End Get
		End Property


		''' <summary>
		''' Starts True and is reset by each UpdateTemplates call, except that a cancelled
		''' SharePoint sign-in leaves the previous value unchanged.
		''' </summary>
		Public Property LastUpdateAttemptSuccessful As Boolean = True

		Public Sub UpdateTemplates(localActionId As UpdateTemplatesActionId, Optional copyImages As Boolean = False, Optional isCalledOnStartup As Boolean = False, Optional ByRef rWasCancelled As Boolean = False) Implements ITemplateManager.UpdateTemplates
            Try
				' BeginInvoke queues the usage logging on the UI dispatcher and returns without
				' waiting, so the sync below starts at once.
				System.Windows.Application.Current.Dispatcher.BeginInvoke(Sub() Me.LogUpdateAsUsage(localActionId))
                GetTemplateSyncManager().UpdateTemplates(copyImages, isCalledOnStartup, rWasCancelled)
            Catch ae As AggregateException
                ' Each inner exception is logged on its own before the original AggregateException
                ' is rethrown.
                For Each e In ae.InnerExceptions
                    Logger.LogError(e.Message, e)
                Next
				LastUpdateAttemptSuccessful = False
                Throw
			Catch sperror As BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Exceptions.SharePointOnlineAuthenticationCanceledException
				Logger.LogError("Cancelled SP authentication when updating Templates folder", sperror)
				Throw
			Catch ex As Exception
				Logger.LogError("There was an error updating the Templates folder", ex)
				LastUpdateAttemptSuccessful = False
				Throw
			End Try
			' Reached only when the sync returns without throwing, which also covers a
			' cancellation reported through rWasCancelled.
			LastUpdateAttemptSuccessful = True
		End Sub

		Public Sub PublishTemplates() Implements ITemplateManager.PublishTemplates
			Try
				GetTemplateSyncManager().PublishTemplates()
			Catch nse As NotSupportedException
				' Here, a NotSupportedException from the sync manager is logged at info level, not
				' as an error.
				Logger.LogInfo($"{NameOf(PublishTemplates)} is not supported for the current server template path '${ServerTemplatePath}'.")
			Catch ex As Exception
				Logger.LogError("There was an error publishing the Templates folder", ex)
			End Try
		End Sub

		Public Sub BackupServerTemplate(serverTemplateFolderPath As String) Implements ITemplateManager.BackupServerTemplate
			Try
				GetTemplateSyncManager().BackupServerTemplate(serverTemplateFolderPath)
			Catch ex As Exception
				Logger.LogError("There was an error backing up the specified template folder to the server", ex)
			End Try
		End Sub

		Public Sub UpdateMetadata() Implements ITemplateManager.UpdateMetadata
			Try
				GetTemplateSyncManager().UpdateMetadata()
			Catch ex As Exception
				Logger.LogError("There was an error updating the Metadata folder", ex)
			End Try
		End Sub

		Public Sub PublishMetadata(serverMetadataFolderPath As String) Implements ITemplateManager.PublishMetadata
			Try
				GetTemplateSyncManager().PublishMetadata(serverMetadataFolderPath)
			Catch ex As Exception
				Logger.LogError("There was an error publishing the Metadata folder", ex)
			End Try
		End Sub

		Public Sub CleanUpThemeFiles() Implements ITemplateManager.CleanUpThemeFiles
			_themeFilesService.CleanUpThemeFiles()
		End Sub

		<DebuggerStepThrough>
		Public Sub PickOffStrayThemeFiles() Implements ITemplateManager.PickOffStrayThemeFiles
			_themeFilesService.PickOffStrayThemeFiles()
		End Sub

		Public Sub WriteThemeFilesList(templatePath As String) Implements ITemplateManager.WriteThemeFilesList
			_themeFilesService.WriteThemeFilesList(templatePath)
		End Sub

		Public Function ReadThemeFilesXml() As String() Implements ITemplateManager.ReadThemeFilesXml
			Return _themeFilesService.ReadThemeFilesXml()
		End Function

		''' <summary>
		''' A fresh lookup on every call, using whatever ServerTemplatePath returns at that moment.
		''' </summary>
		Private Function GetTemplateSyncManager() As TemplateSyncManager
			Return _syncManagerFactory.GetTemplateSyncManager(ServerTemplatePath)
		End Function

		Private Sub LogUpdateAsUsage(localActionId As UpdateTemplatesActionId)
			Dim actionIdString = $"{NameOf(UpdateTemplates)}.{localActionId}"
			Me.LogActionIdAsUsage(actionIdString, Me.ServerTemplatePath)
		End Sub

		''' <summary>
		''' For example, "UpdateTemplates.RestoreDefaults" is logged as
		''' "RalroMexPowerPoint.UpdateTemplates.RestoreDefaults". Failures are logged and swallowed
		''' so usage logging never breaks the caller.
		''' </summary>
		Public Sub LogActionIdAsUsage(localActionId As String, serverTemplateFolderPath As String) Implements ITemplateManager.LogActionIdAsUsage
			Try
				Dim actionIdString = $"{"RalroMexPowerPoint"}.{localActionId}"
				Dim usageProps = UsageActionUtils.GetTemplatingUsageProperties(
					New Dictionary(Of String, DMVBLibB.Models.SrcLmUriInfo) From {
						{serverTemplateFolderPath, DMVBLibB.Models.SrcLmUriInfo.Create(serverTemplateFolderPath)}}).ToArray
				' The dictionary passed above has one key, so one property set comes back and one
				' usage entry is logged; if nothing comes back, the action is still logged,
				' without properties.
				If usageProps Is Nothing OrElse Not usageProps.Any Then
					Logger.LogActionIdAsUsage(actionIdString, Nothing)
				Else
					For Each props In usageProps
						Logger.LogActionIdAsUsage(actionIdString, props)
					Next
				End If
			Catch ex As Exception
				Logger.LogError($"Failed to log usage for {localActionId}", ex)
			End Try
		End Sub

	End Class

End Namespace
