Imports System.IO
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports DMPresLinkPPT
Imports DMPresLinkPPT.TemplateManagers
Imports Extensibility
Imports Microsoft.Office.Core
Imports Xunit
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The (Re)Apply Template wizard (fApplyMaster) on a presentation of the stand-in PowerPoint, with
''' the add-in connected as Office connects it.
''' </summary>
<Collection("PowerPoint")>
Public Class ApplyMasterTests
    Implements IDisposable

    Private ReadOnly _addin As New OfficeAddinClass()
    Private ReadOnly _ppt As New PowerPoint.Application()
    Private ReadOnly _presentation As PowerPoint.Presentation
    Private _custom As Array = New Object() {}

    Public Sub New()
        StandInSignIn.SignIn("jdoe", "123456")
        OfficeHost.Program.Register(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HookKeys.reg"))
        _presentation = _ppt.Presentations.Add()
        _addin.OnConnection(_ppt, ext_ConnectMode.ext_cm_Startup, _addin, _custom)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, _custom)
        StandInSignIn.SignOut()
    End Sub

    <Fact>
    Public Sub TheWizardStepsForwardAndBackAndGoAppliesTheChosenTemplatesMasterAndViewMode()
        Dim templateName As String = "Board " & Guid.NewGuid().ToString("N")
        Dim folder As String = Path.Combine(TemplateManager.Instance.ClientTemplatePath, templateName)
        Directory.CreateDirectory(folder)
        Try
            Dim template = _ppt.Presentations.Add()
            template.Designs(1).Name = "Board master"
            template.SaveCopyAs(Path.Combine(folder, "Blank.potx"))
            template.Close()
            Using wizard As New fApplyMaster
                Assert.True(wizard.Init(_presentation))
                wizard.Show()
                wizard.cmbTemplate.SelectedItem = templateName
                For i As Integer = 1 To 4
                    wizard.btnNext.PerformClick()
                Next
                Assert.True(wizard._frmStep_4.Visible)
                Assert.False(wizard.btnNext.Enabled)
                wizard.btnBack.PerformClick()
                Assert.True(wizard._frmStep_3.Visible)
                Assert.False(wizard._frmStep_4.Visible)
                wizard.OptScaleGray.Checked = True
                wizard.btnGo.PerformClick()
            End Using

            Assert.Equal("Board master", _presentation.Designs(1).Name)
            Assert.Equal(MsoTriState.msoTrue, _presentation.Windows(1).BlackAndWhite)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
