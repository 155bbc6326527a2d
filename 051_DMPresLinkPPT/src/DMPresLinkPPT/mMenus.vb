Imports System.Threading
Imports EvtaTra.Utilities
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT
Module mMenus

	#Region "Enums"

	#End Region 'Enums

	#Region "Fields"

	Private Const gcUpdateCaption As String = "&Update"
	Private Const gcRegHideLinkedSlides As String = "HideLinkedSlides"
	Private Const gcRegHideTools As String = "HideTools"

	''' <summary>
	''' Presentations waiting to close are keyed "_1", "_2" and so on. Each key is shared with its
	''' timer in gPresCloseTimers, and gCollectionLock guards both.
	''' </summary>
	Private gColPresToClose As New Collection
	Private gPresCloseTimers As New Dictionary(Of String, Timer)
	Private gCollectionLock As New Object

	#End Region 'Fields

	#Region "Methods"

    ''' <summary>
    ''' The user's HideLinkedSlides setting: linked slides (PowerPoint sources) are not offered.
    ''' </summary>
    Public Function HideLinkedSlides() As Boolean
        Return mPL.BoolSetting(gcRegHideLinkedSlides, False)
    End Function

	#End Region 'Methods

    ''' <summary>
    ''' The add-in's menus: the colour menus start from the last colours the user picked.
    ''' </summary>
    Friend Sub CreateDMMenus()
        SetLastColorSettings()
    End Sub

	Private Sub SetLastColorSettings()

        oDMVBLib.iProduct.InitializeLastColorSettings(SettingsMgr,
                                                      "RalroMex.PPTLastBorderColor",
                                                      "RalroMex.PPTLastFillColor",
                                                      "RalroMex.PPTLastTextColor",
                                                      "RalroMex.PPTColorMenuBorder",
                                                      "RalroMex.PPTColorMenuFill",
                                                      "RalroMex.PPTColorMenuText")
    End Sub

    ''' <summary>
    ''' Close the presentation if it was opened by the app after a given delay.
    ''' </summary>
    ''' <param name="vNumSeconds">Time to delay</param>
    Public Sub CloseOnTimer(vNumSeconds As Single, vPres As PowerPoint.Presentation)

        ' Static keeps the counter across calls, so every scheduled close gets a new key.
        Static sPresCloseCount As Integer

        Try

            ' A zero or negative delay, or no presentation, schedules nothing.
            If vNumSeconds <= 0 Or vPres Is Nothing Then Return
            Dim CloseTimer As Timer
            Dim callback As New TimerCallback(AddressOf ClosePresentationCallback)

            Dim key As String
            ' The counter, the collection entry and the timer entry change under one lock so the
            ' key stays consistent between them.
            SyncLock gCollectionLock
                sPresCloseCount += 1
                key = "_" & sPresCloseCount
                gColPresToClose.Add(vPres, key)

                ' The first time the timer fires, it will be after the supplied number of seconds
                CloseTimer = New Timer(callback, key,
                                       Convert.ToInt32(vNumSeconds * 1000),
                                       Timeout.Infinite)
                ' Holding the timer here keeps it referenced until it fires.
                gPresCloseTimers.Add(key, CloseTimer)
            End SyncLock

        Catch ex As Exception

            Logger.LogError(Err.Description)

        End Try

    End Sub

    ''' <summary>
    ''' Status method for CloseOnTimer.
    ''' </summary>
    Public Sub ClosePresentationCallback(stateInfo As Object)

        Try

            Dim vPres As PowerPoint.Presentation
            Dim closeAction As Action
            SyncLock gCollectionLock
                ' The timer state is the key created in CloseOnTimer.
                Dim key = DirectCast(stateInfo, String)
                closeAction = New Action(Sub()
                                                  SyncLock gCollectionLock
                                                  vPres = DirectCast(gColPresToClose.Item(key), PowerPoint.Presentation)

                                                  If vPres IsNot Nothing Then
                                                      gColPresToClose.Remove(key)
                                                      DMPPTLib.SafePPTCalls.SaveAndClosePresentation(vPres)
                                                  End If
                                                  End SyncLock

                                              End Sub)

                ' The timer is disposed and forgotten before the close runs.
                gPresCloseTimers(key).Dispose()
                gPresCloseTimers.Remove(key)
                ' The lock is released before waiting on the main thread; the close action takes it
                ' again while it runs, so no other close or schedule runs meanwhile.
            End SyncLock
            MainThreadExecutor.SyncExecute(closeAction)

        Catch ex As Exception

            Logger.LogError(ex.Message)

        End Try

    End Sub

End Module
End Namespace
