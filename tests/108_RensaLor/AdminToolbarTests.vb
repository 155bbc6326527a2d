Imports Xunit

''' <summary>
''' The dispatcher's own settings for the ribbon: the admin menus (UpdateAdminMenus) and FastTrack's
''' toolbar (ToggleToolbar), kept in the director where the ribbon reads them.
''' </summary>
Partial Public Class DispatcherTests

    Private Function DirectorSetting(vName As String) As Object
        ' CreateObject returns the director over COM; the internal interface is what exposes
        ' GetSetting by name.
        Return CType(CreateObject("BelreVo.CoiDirector"), BelreVo.Interop.CoiDirector.ICoiDirectorInternal).GetSetting(vName)
    End Function

    <Fact>
    Public Sub TheAdminMenusStayHiddenBelowTheAdministratorsAccessLevel()
        _thread.Run(Sub()
                        Dim handler As Dispatcher = DMCoiCom.Globals.CoiLib.GetDMCoiHandler(_excel, True)
                        handler.UpdateAdminMenus()
                        ' After UpdateAdminMenus the signed-in test user is expected to be below
                        ' the administrator's level, so the IsAdmin setting reads False.
                        Assert.Equal(Of Object)(False, DirectorSetting("RalroMex.PresLinkXL.IsAdmin"))
                    End Sub)
    End Sub

    <Fact>
    Public Sub FastTracksToolbarIsHiddenAndShownAgain()
        _thread.Run(Sub()
                        Dim handler As Dispatcher = DMCoiCom.Globals.CoiLib.GetDMCoiHandler(_excel, True)
                        Dim before = DirectorSetting("RalroMex.FastTrack.Visible")
                        ' An unset setting counts as shown, so the first toggle hides the toolbar
                        ' and the second brings back the starting state.
                        Dim shown As Boolean = before Is Nothing OrElse CBool(before)
                        handler.ToggleToolbar()
                        Assert.Equal(Not shown, CBool(DirectorSetting("RalroMex.FastTrack.Visible")))
                        handler.ToggleToolbar()
                        Assert.Equal(shown, CBool(DirectorSetting("RalroMex.FastTrack.Visible")))
                    End Sub)
    End Sub

End Class
