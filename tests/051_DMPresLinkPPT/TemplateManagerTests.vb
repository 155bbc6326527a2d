Imports System.IO
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports DMPresLinkPPT
Imports DMPresLinkPPT.TemplateManagers
Imports DMPresLinkPPT.TemplateManagers.TemplateFiles
Imports Extensibility
Imports Xunit
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The template manager with the add-in connected to the stand-in PowerPoint. Its sync
''' (LocalSyncManager) runs on WPF's dispatcher under a WPF progress window, whose type its
''' methods take, so it is followed through the code: Mono loads none of them.
''' </summary>
<Collection("PowerPoint")>
Public Class TemplateManagerTests
    Implements IDisposable

    Private ReadOnly _addin As New OfficeAddinClass()
    Private ReadOnly _ppt As New PowerPoint.Application()
    Private _custom As Array = New Object() {}
    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "PresLink " & Guid.NewGuid().ToString("N"))

    Public Sub New()
        StandInSignIn.SignIn("jdoe", "123456")
        OfficeHost.Program.Register(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HookKeys.reg"))
        _ppt.Presentations.Add()
        _addin.OnConnection(_ppt, ext_ConnectMode.ext_cm_Startup, _addin, _custom)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, _custom)
        StandInSignIn.SignOut()
        If Directory.Exists(_root) Then Directory.Delete(_root, True)
    End Sub

    ''' <summary>
    ''' Whether the add-in's start (and the template prompt) syncs the firm's templates: when the
    ''' firm's PresLink folder is set and its Templates folder holds templates.
    ''' </summary>
    <Fact>
    Public Sub TemplatesAreCheckedForUpdatesWhenTheFirmsTemplatesFolderHoldsTemplates()
        Dim locations = mDOM.oDMVBLib.iFileLocations
        Dim firmRoot As String = locations.PresLinkServerRootPath
        locations.SetUpdatesPresLinkRootPath(_root)
        Try
            Directory.CreateDirectory(Path.Combine(_root, "Templates"))
            Assert.Equal(Path.Combine(_root, "Templates"), TemplateManager.Instance.ServerTemplatePath)
            Assert.False(mDOM.IsTemplateUpdateNeeded())

            Directory.CreateDirectory(Path.Combine(_root, "Templates", "Board"))
            Assert.True(mDOM.IsTemplateUpdateNeeded())
        Finally
            locations.SetUpdatesPresLinkRootPath(firmRoot)
        End Try
    End Sub

End Class

''' <summary>A template file's own download rule: it reads only its constructor's arguments, needing no PowerPoint.</summary>
Public Class TemplateMetadataFileTests
    <Fact>
    Public Sub ALocalTemplateFileWhoseWriteTimeCannotBeReadIsDownloadedFromTheServer()
        Dim file As New TemplateMetadataFile("C:\Templates\MetaData\Themes.xml", Nothing, True)

        Assert.True(file.ShouldDownloadFromServer(New Date(2026, 12, 1, 10, 5, 0)))
    End Sub
End Class
