''' <summary>
''' The colours the user applied last (fill, border, text), which the add-ins' colour buttons apply
''' again. They are kept as settings of the director (SettingsMgr), under the names the add-in gives;
''' each is also set under its colour menu's name, which the ribbon's colour menu shows.
''' </summary>
Partial Public Class iVBLibProduct

    Private gLastBorderColor As Integer = mConst.dmColorUnchanged
    Private gLastFillColor As Integer = mConst.dmColorUnchanged
    Private gLastTextColor As Integer = mConst.dmColorUnchanged
    Private gColorMenuNames As New Dictionary(Of String, String)

    Public Sub InitializeLastColorSettings(vSettingsMgr As DMCoiCom.SettingsMgr, vBorderName As String, vFillName As String, vTextName As String, vBorderMenuName As String, vFillMenuName As String, vTextMenuName As String)
        gColorMenuNames(vBorderName) = vBorderMenuName
        gColorMenuNames(vFillName) = vFillMenuName
        gColorMenuNames(vTextName) = vTextMenuName
        gLastBorderColor = ReadColorSetting(vSettingsMgr, vBorderName, gLastBorderColor)
        gLastFillColor = ReadColorSetting(vSettingsMgr, vFillName, gLastFillColor)
        gLastTextColor = ReadColorSetting(vSettingsMgr, vTextName, gLastTextColor)
    End Sub

    Public Function LastBorderColor() As Integer
        Return gLastBorderColor
    End Function

    Public Function LastFillColor() As Integer
        Return gLastFillColor
    End Function

    Public Function LastTextColor() As Integer
        Return gLastTextColor
    End Function

    Public Sub SetLastBorderColor(vVal As Integer, vSettingsMgr As DMCoiCom.SettingsMgr, vName As String)
        gLastBorderColor = vVal
        WriteColorSetting(vSettingsMgr, vName, vVal)
    End Sub

    Public Sub SetLastFillColor(vVal As Integer, vSettingsMgr As DMCoiCom.SettingsMgr, vName As String)
        gLastFillColor = vVal
        WriteColorSetting(vSettingsMgr, vName, vVal)
    End Sub

    Public Sub SetLastTextColor(vVal As Integer, vSettingsMgr As DMCoiCom.SettingsMgr, vName As String)
        gLastTextColor = vVal
        WriteColorSetting(vSettingsMgr, vName, vVal)
    End Sub

    Private Shared Function ReadColorSetting(vSettingsMgr As DMCoiCom.SettingsMgr, vName As String, vDefault As Integer) As Integer
        If vSettingsMgr Is Nothing Then Return vDefault
        Try
            Dim lValue As Object = Nothing
            vSettingsMgr.GetSetting(vName, lValue)
            If lValue IsNot Nothing AndAlso IsNumeric(lValue) Then Return CInt(lValue)
        Catch ex As Exception
            ' A setting not yet written: the colour stays unchanged.
        End Try
        Return vDefault
    End Function

    Private Sub WriteColorSetting(vSettingsMgr As DMCoiCom.SettingsMgr, vName As String, vVal As Integer)
        If vSettingsMgr Is Nothing Then Exit Sub
        vSettingsMgr.SetSetting(vName, vVal)
        If gColorMenuNames.ContainsKey(vName) Then vSettingsMgr.SetSetting(gColorMenuNames(vName), vVal)
    End Sub

End Class
