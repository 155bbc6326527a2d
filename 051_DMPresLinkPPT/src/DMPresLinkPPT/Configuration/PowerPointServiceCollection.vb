' Builds and hands out a single, lazily created instance of each of the add-in's services, so
' every caller of a getter shares one object per service. Each Lazy field runs its factory on the
' first Value access. Factories call the public getters or other Lazy fields, so the pitchbook URL
' and Base64 services share one stream service, and that stream service uses the shared slides
' helper and both placeholder fitters. Host objects such as mDOM.HostApp and mDOM.oDMVBLib are
' read only when a service that depends on them is first requested, so they must be ready by then.
Imports System.Net.Http
Imports DMInterfaces.Pitchbook
Imports DMInterfaces.Pitchly
Imports DMPresLinkPPT.Interfaces
Imports DMPresLinkPPT.Pitchbook.Services
Imports DMPresLinkPPT.Services
Imports DMPresLinkPPT.TemplateManagers
Imports DMVBLibB.Interfaces

Namespace DMPresLinkPPT.Configuration
    Public Module PowerPointServiceCollection

        ''' <summary>
        ''' mDOM.HostApp is captured at the first request, so a later change of host app is not seen
        ''' by this provider.
        ''' </summary>
        Private ReadOnly LazyWindowHandlerProvider As Lazy(Of PowerPointAppWindowHandleProvider) =
            New Lazy(Of PowerPointAppWindowHandleProvider)(Function() New PowerPointAppWindowHandleProvider(mDOM.HostApp))

        Private ReadOnly LazyTemplateRegistrySettings As Lazy(Of TemplateSettings) =
            New Lazy(Of TemplateSettings)(Function() New TemplateSettings)

        ''' <summary>
        ''' Calls GetTemplateRegistrySettings, so the delta service and any direct callers of that
        ''' getter share one TemplateSettings instance.
        ''' </summary>
        Private ReadOnly LazyTemplateDirDeltaService As Lazy(Of TemplateDirDeltaService) =
            New Lazy(Of TemplateDirDeltaService)(
                Function() New TemplateDirDeltaService(
                    BelreVo.Office.Productivity.Core.Clients.SharePointOnline.SharePointOnlineFactories.CreateSharePointOnlineClient(),
                    DeltaMetadataRepository.Instance,
                    mDOM.oDMVBLib.iFileLocations,
                    GetTemplateRegistrySettings()
                    )
            )

        ''' <summary>
        ''' A single HttpClient, created on first use, is handed to the URL service.
        ''' </summary>
        Private ReadOnly LazyHttpClient As Lazy(Of HttpClient) = New Lazy(Of HttpClient)(Function() New HttpClient())

        ''' <summary>
        ''' The fitters are passed in the order simple, then table. The last two constructor
        ''' arguments are left as Nothing.
        ''' </summary>
        Private ReadOnly LazyInsertPitchbookSlidesStreamService As Lazy(Of InsertPitchbookSlidesStreamService) =
            New Lazy(Of InsertPitchbookSlidesStreamService)(
                Function() New InsertPitchbookSlidesStreamService(
                    New PitchbookSlidesInserter(
                        GetPitchbookSlidesHelper(),
                        New List(Of IPlaceholderFitter) From
                        {GetSimplePlaceholderFitter(),
                         GetTablePlaceholderFitter()}
                        ),
                    New System.IO.Abstractions.FileSystem(),
                    Nothing,
                    Nothing))

        ''' <summary>
        ''' Shares the one stream service with the Base64 service, so both insert slides through the
        ''' same inserter.
        ''' </summary>
        Private ReadOnly LazyInsertPitchbookSlidesUrlService As Lazy(Of InsertPitchbookSlidesUrlService) =
            New Lazy(Of InsertPitchbookSlidesUrlService)(
                Function() New InsertPitchbookSlidesUrlService(LazyHttpClient.Value,
                                                              LazyInsertPitchbookSlidesStreamService.Value))

        Private ReadOnly LazyInsertPitchbookBase64SlidesService As Lazy(Of InsertPitchbookBase64SlidesService) =
            New Lazy(Of InsertPitchbookBase64SlidesService)(
                Function() New InsertPitchbookBase64SlidesService(LazyInsertPitchbookSlidesStreamService.Value))

        Private ReadOnly LazyPitchbookSlidesHelper As New Lazy(Of PitchbookSlidesHelper)(Function() New PitchbookSlidesHelper)

        Private ReadOnly LazySlideSizeService As Lazy(Of SlideSizeService) _
            = New Lazy(Of SlideSizeService)(Function() New SlideSizeService)

        Private ReadOnly LazySimplePlaceholderFitter As Lazy(Of SimplePlaceholderFitter) _
            = New Lazy(Of SimplePlaceholderFitter)(Function() New SimplePlaceholderFitter)

        Private ReadOnly LazyTablePlaceholderFitter As Lazy(Of TablePlaceholderFitter) _
            = New Lazy(Of TablePlaceholderFitter)(Function() New TablePlaceholderFitter)

        ''' <summary>
        ''' A Lazy(Of T) built from a factory defaults to thread-safe, run-once creation. If the
        ''' factory throws, the exception is cached and rethrown on every later call to the same
        ''' getter.
        ''' </summary>
        Public Function GetWindowHandlerProvider() As IWindowHandleProvider
            Return LazyWindowHandlerProvider.Value
        End Function

        Public Function GetTemplateRegistrySettings() As ITemplateSettings
            Return LazyTemplateRegistrySettings.Value
        End Function

        Public Function GetTemplateDirDeltaService() As ITemplateDirDeltaService
            Return LazyTemplateDirDeltaService.Value
        End Function

        Public Function GetInsertPitchbookSlidesUrlService() As IInsertPitchbookSlidesUrlService
            Return LazyInsertPitchbookSlidesUrlService.Value
        End Function

        Public Function GetInsertPitchbookBase64SlidesService() As IInsertPitchbookBase64SlidesService
            Return LazyInsertPitchbookBase64SlidesService.Value
        End Function

        Public Function GetPitchbookSlidesHelper() As BelreVo.Office.Productivity.Core.Interfaces.IPitchbookSlidesHelper
            Return LazyPitchbookSlidesHelper.Value
        End Function

        Public Function GetSlideSizeService() As ISlideSizeService
            Return LazySlideSizeService.Value
        End Function

        Public Function GetSimplePlaceholderFitter() As IPlaceholderFitter
            Return LazySimplePlaceholderFitter.Value
        End Function

        Public Function GetTablePlaceholderFitter() As IPlaceholderFitter
            Return LazyTablePlaceholderFitter.Value
        End Function
    End Module
End Namespace
