Imports System.IO
Imports System.Threading
Imports EvtaTra.Utilities
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT
Partial Module mDOM

	#Region "Properties"

    Public HostApp As PowerPoint.Application
	Public PPTHolder As cPPT

    ' for direct access to DMLibVB services
    Public oDMVBLib As diDMVBLib
    Public oDMPPTLib As diDMPPTLib
    Public oDMLinkLib As diDMLinkLib
    Public oGlobal As iGlobal

    Public Template As cTemplate
    Public StdTags As DMVBLibB.iStdTags
    Public DMGroups As DMVBLibB.iCollection
    Public SettingsMgr As DMCoiCom.ISettingsMgr

    ' To enable parent app to events firing in Excel app
    Public ExcelDispatcher As Object


    #End Region 'Properties

    #Region "Fields"

    Private gColorMenuTimer As Threading.Timer
    Private gTemplateTimer As Threading.Timer

    #End Region 'Fields

    #Region "Methods"


    ''' <summary>
    ''' A failure here is only logged, so logging the flexible linking setting never stops the
    ''' caller.
    ''' </summary>
    Private Sub LogFlexibleLinkingSetting()

        Try

            oDMVBLib.iProduct.LogFlexLinkingEnabled()

        Catch ex As Exception

            Logger.LogError("Error logging flexible linking setting.", ex)

        End Try

    End Sub

    ''' <summary>
    ''' Check to see if the template directory path has been customized.
    ''' </summary>
    Private Function IsServerPathCustomized() As Boolean
        ' The common folder path gets trailing backslashes before the case-insensitive comparison.
        ' A server root equal to that default counts as not customized.
        Return Not String.Equals(
            DMVBLibB.iString.FormatPath(DMVBLibB.mConst.CommonFolderPath()),
            oDMVBLib.iFileLocations.PresLinkServerRootPath,
            StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' If user has activated PresLink within the 24hour limit, check for template files on the server to sync with local
    ''' </summary>
    ''' <returns>True if server templates should be checked for updates</returns>
    Public Function IsTemplateUpdateNeeded() As Boolean

        Try

            ' AndAlso short-circuits, so the server query runs only when a custom path, the update
            ' setting, a non-admin user and the update interval all allow it. Admin users never
            ' trigger it.
            Return IsServerPathCustomized() AndAlso mPL.CheckForTemplateUpdates() AndAlso
                   Not oDMVBLib.iProduct.Admin AndAlso
                   mPPTDLL.IsTimeForUpdate() AndAlso
                   DMPresLinkPPT.TemplateManagers.TemplateManager.Instance.CheckServerForTemplateUpdates()

        Catch ex As Exception

            Logger.LogError("There was an error checking to see if a template update is needed.", ex)
            ' Any exception in these checks means no update is attempted.
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Delays the creation of the PresLink color menus after a specified number of seconds
    ''' </summary>
    Public Sub CreateColorMenusOnTimer(vNumSeconds As Single)

        Try

            ' A zero or negative delay falls back to 2 seconds rather than skipping the menus.
            If vNumSeconds <= 0 Then vNumSeconds = 2
            ' The delay in seconds becomes milliseconds, so 1.5 gives 1500. A period of
            ' Timeout.Infinite makes the timer fire once. A delay too large for Int32 makes
            ' Convert.ToInt32 throw, and then no timer is created.
            Dim TimerCallback As New TimerCallback(AddressOf CreateColorMenusCallback)

            ' Create an auto-resetting event.
            Dim autoEvent As New AutoResetEvent(False)

            ' The first time the timer fires, it will be after the supplied number of seconds
            gColorMenuTimer = New Timer(TimerCallback, autoEvent, Convert.ToInt32(vNumSeconds * 1000), Timeout.Infinite)

        Catch ex As Exception

            Logger.LogError(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Status method for CreateColorMenusOnTimer.
    ''' </summary>
    Private Sub CreateColorMenusCallback()

        Try

            ' The timer runs on a thread-pool thread, so the menus are built through the
            ' main-thread executor.
            gColorMenuTimer.Dispose()
            MainThreadExecutor.SyncExecute(Sub() CreateDMMenus())

        Catch ex As Exception

            Logger.LogError(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Load the PresLInk template after a given delay
    ''' </summary>
    ''' <param name="vNumSeconds">Time to delay</param>
    Public Sub LoadTemplateOnTimer(vNumSeconds As Single)

        Try

            ' Unlike the color menus, a zero or negative delay skips the template load entirely.
            If vNumSeconds <= 0 Then Return
            Dim autoEvent As AutoResetEvent

            Dim TimerCallback As New TimerCallback(AddressOf LoadTemplateCallback)

            ' Create an auto-resetting event.
            autoEvent = New AutoResetEvent(False)

            ' The first time the timer fires, it will be after the supplied number of seconds
            gTemplateTimer = New Timer(TimerCallback, autoEvent,
                                       Convert.ToInt32(vNumSeconds * 1000),
                                       Timeout.Infinite)

        Catch ex As Exception

            Logger.LogError(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Status method for LoadTemplateOnTimer.
    ''' </summary>
    Public Sub LoadTemplateCallback()

        Try

            gTemplateTimer.Dispose()
            MainThreadExecutor.SyncExecute(Sub()
                                               ' The template is loaded before the menus are built,
                                               ' both on the main thread.
                                               EnsureTemplateLoaded(True, True)
                                               CreateDMMenus()
                                           End Sub)

        Catch ex As Exception

            Logger.LogError(ex.Message)

        End Try

    End Sub

#End Region 'Methods
End Module
End Namespace
