' Exposes named-setting reads and writes to COM clients by forwarding them to a director object
' held in a public field. A caller must assign that field before either method is used. Each
' method first checks the field and the name, then delegates. On any failure it logs the setting
' name and rethrows.
Imports System.Runtime.InteropServices
Imports EvtaTra
Imports EvtaTra.Utilities
Imports BelreVo.Interop.CoiDirector

<ComVisible(True)>
<ProgId("DMCoiCom.SettingsMgr")>
<ClassInterface(ClassInterfaceType.AutoDual)>
<Guid("381F7111-9958-49D9-9645-30FE5195713D")>
Public Class SettingsMgr
    Implements ISettingsMgr

    ''' <summary>
    ''' Left Nothing until assigned from outside; both methods throw until it is set.
    ''' </summary>
    Public gSettingsMgr As ICoiDirectorInternal

    Private Sub VerifySettingsManagerAndSettingName(vName As String)
        If gSettingsMgr Is Nothing Then
            Throw New ApplicationException("DMCoiSettingsMgr not initialized")
        End If

        If String.IsNullOrEmpty(vName) Then
            Throw New ApplicationException("Setting name is blank")
        End If
    End Sub

    Public Sub GetSetting(vName As String, ByRef rValue As Object) Implements ISettingsMgr.GetSetting
        Try
            VerifySettingsManagerAndSettingName(vName)
            rValue = gSettingsMgr.GetSetting(vName)
        Catch ex As Exception
            Logger.LogError($"GetSettings failed for {vName}", ex, 4)
            ' A bare Throw rethrows the original exception with its stack trace after logging.
            Throw
        End Try
    End Sub

    Public Sub SetSetting(vName As String, vValue As Object) Implements ISettingsMgr.SetSetting
        Try
            VerifySettingsManagerAndSettingName(vName)
            gSettingsMgr.SetSetting(vName, vValue)
        Catch ex As Exception
            Logger.LogError($"SetSettings failed for {vName}", ex, 4)
            Throw
        End Try
    End Sub
End Class
