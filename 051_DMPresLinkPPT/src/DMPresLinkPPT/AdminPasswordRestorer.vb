' Captures the admin password from mPL and the DMVBLibB access level when constructed, and writes
' both back on dispose; any failure while restoring them is logged instead of thrown.
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
    Public Class AdminPasswordRestorer
        Inherits EvtaTra.DisposableBase

        Private ReadOnly _password As String
        Private ReadOnly _accessLevel As Integer

        Public Sub New()
            _password = mPL.GetAdminPwd
            _accessLevel = DMVBLibB.SettingTools.AccessLevel
        End Sub

        Protected Overrides Sub OnDispose()
            Try
                mPL.SetAdminPwd(_password, False)
                DMVBLibB.SettingTools.AccessLevel = _accessLevel
            Catch e As Exception
                Logger.LogError(e)
            End Try
        End Sub
    End Class
End Namespace
