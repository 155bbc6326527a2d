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

    Private ReadOnly _addin As New OfficeAddinClass()
    Private ReadOnly _ppt As New PowerPoint.Application()
    Private _presentation As PowerPoint.Presentation
    ''' <summary>
    ''' The same empty custom array is passed to both OnConnection and OnDisconnection.
    ''' </summary>
    Private _custom As Array = New Object() {}

    ''' <summary>
    ''' Runs on an MTA thread: the add-in's main-thread executor takes the first STA thread that
    ''' connects (the runner's own thread is STA when tests don't run in parallel), and
    ''' LinkingEngineTests needs it on the Office thread it starts.
    ''' </summary>
    <Fact>
    Public Sub TheWizardStepsForwardAndBackAndGoAppliesTheChosenTemplatesMasterAndViewMode()
        ' An exception on the worker thread would not reach xUnit, so it is kept here and thrown
        ' again after Join.
        Dim failure As Exception = Nothing
        Dim worker As New Threading.Thread(Sub()
                                               Try
                                                   ' The user is signed in before the add-in connects
                                                   ' and signed out only after it disconnects.
                                                   StandInSignIn.SignIn("jdoe", "123456")
                                                   OfficeHost.Program.Register(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HookKeys.reg"))
                                                   ' The presentation exists before the add-in
                                                   ' connects, and the wizard is later started on it.
                                                   _presentation = _ppt.Presentations.Add()
                                                   _addin.OnConnection(_ppt, ext_ConnectMode.ext_cm_Startup, _addin, _custom)
                                                   Try
                                                       StepThroughTheWizard()
                                                   Finally
                                                       ' Disconnecting in Finally lets sign-out happen even
                                                       ' when a step of the wizard fails.
                                                       _addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, _custom)
                                                       StandInSignIn.SignOut()
                                                   End Try
                                               Catch ex As Exception
                                                   failure = ex
                                               End Try
                                           End Sub)
        worker.SetApartmentState(Threading.ApartmentState.MTA)
        worker.Start()
        worker.Join()
        ' The worker's exception becomes the inner exception, which keeps its stack.
        If failure IsNot Nothing Then Throw New Exception("The wizard's run failed", failure)
    End Sub

    Private Sub StepThroughTheWizard()
        ' A unique name keeps this template's folder from clashing with another run's folder.
        Dim templateName As String = "Board " & Guid.NewGuid().ToString("N")
        Dim folder As String = Path.Combine(TemplateManager.Instance.ClientTemplatePath, templateName)
        Directory.CreateDirectory(folder)
        Try
            ' The template is a new presentation whose first design is renamed and saved as
            ' Blank.potx in that folder; that design name is what the last assertions look for.
            Dim template = _ppt.Presentations.Add()
            template.Designs(1).Name = "Board master"
            template.SaveCopyAs(Path.Combine(folder, "Blank.potx"))
            template.Close()
            Using wizard As New fApplyMaster
                Assert.True(wizard.Init(_presentation))
                wizard.Show()
                ' The template is chosen by its folder name.
                wizard.cmbTemplate.SelectedItem = templateName
                ' Four clicks on Next reach step 4, where Next is disabled.
                For i As Integer = 1 To 4
                    wizard.btnNext.PerformClick()
                Next
                Assert.True(wizard._frmStep_4.Visible)
                Assert.False(wizard.btnNext.Enabled)
                ' Back hides step 4 and shows step 3, where the gray scale option is chosen before
                ' Go.
                wizard.btnBack.PerformClick()
                Assert.True(wizard._frmStep_3.Visible)
                Assert.False(wizard._frmStep_4.Visible)
                wizard.OptScaleGray.Checked = True
                wizard.btnGo.PerformClick()
            End Using

            Assert.Equal("Board master", _presentation.Designs(1).Name)
            ' The gray scale choice shows up as a black-and-white view in the presentation's first
            ' window.
            Assert.Equal(MsoTriState.msoTrue, _presentation.Windows(1).BlackAndWhite)
        Finally
            ' The template folder is removed even when the wizard fails.
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
