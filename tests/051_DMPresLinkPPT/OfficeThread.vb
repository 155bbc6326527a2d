Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports DMPresLinkPPT
Imports Extensibility
Imports Microsoft.Win32
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Runs a test's body on an STA thread of its own, as Office runs the add-ins. The add-ins'
''' main-thread executor binds to the first thread that connects one: it is let go for the body, so
''' the body's thread binds it, and given back after, so no later test waits on a thread that ended
''' (or on the runner's thread, blocked here in Join).
''' </summary>
Friend Module OfficeThread

    Friend Sub Run(body As Action)
        Dim executor As FieldInfo = GetType(EvtaTra.Utilities.MainThreadExecutor).GetField("_mainDispatcher", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim boundBefore As Object = executor.GetValue(Nothing)
        Dim failure As Exception = Nothing
        Dim thread As New Thread(Sub()
                                     Try
                                         body()
                                     Catch ex As Exception
                                         failure = ex
                                     End Try
                                 End Sub)
        thread.SetApartmentState(ApartmentState.STA)
        executor.SetValue(Nothing, Nothing)
        thread.Start()
        thread.Join()
        executor.SetValue(Nothing, boundBefore)
        If failure IsNot Nothing Then Throw New Exception("The step on Office's thread failed", failure)
    End Sub

    ''' <summary>
    ''' Runs body on an Office thread with the PowerPoint add-in connected to a presentation of one blank
    ''' slide (body gets its iGlobal and the slide) and the Excel add-in connected to the Excel that the
    ''' PowerPoint add-in starts (mDOM.ExcelIsRunning), signed in; all is let go after.
    ''' </summary>
    Friend Sub RunWithExcel(body As Action(Of iGlobal, PowerPoint.Slide, Excel.Application))
        Run(Sub()
                Dim custom As Array = New Object() {}
                StandInSignIn.SignIn("jdoe", "123456")
                Using settings = Registry.CurrentUser.CreateSubKey("Software\BelreVo\OfficeIntegration")
                    settings.SetValue("DisableOfficeCache", 1)
                End Using
                OfficeHost.Program.Register(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HookKeys.reg"))
                Dim ppt As New PowerPoint.Application()
                Dim slide = ppt.Presentations.Add().Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank)
                Dim pptAddin As New OfficeAddinClass()
                pptAddin.OnConnection(ppt, ext_ConnectMode.ext_cm_Startup, pptAddin, custom)
                Dim handler As iGlobal = Global.DMCoiCom.Globals.CoiLib.SubmitGeneralEvent(ppt, "RalroMexPowerPoint.GetDMCoiHandler")
                mDOM.ExcelIsRunning(True, False)
                Dim excel As Excel.Application = mXLA.GetOpenXL(False)
                Dim excelAddin As New OfficeAddinClass()
                excelAddin.OnConnection(excel, ext_ConnectMode.ext_cm_Startup, excelAddin, custom)
                Try
                    body(handler, slide, excel)
                Finally
                    excelAddin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, custom)
                    pptAddin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, custom)
                    Using settings = Registry.CurrentUser.CreateSubKey("Software\BelreVo\OfficeIntegration")
                        settings.DeleteValue("DisableOfficeCache", False)
                    End Using
                    StandInSignIn.SignOut()
                End Try
            End Sub)
    End Sub

End Module
