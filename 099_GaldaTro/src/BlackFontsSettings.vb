' Reads two per-user registry settings, a black-fonts flag and a picture font color, and copies
' them into the settings manager under the RalroMex keys. InitializeBlackFonts sets up the flag
' first and then the color. When a registry value is missing, a default is written first and then
' read back, so the settings manager gets what the registry now holds. ToggleAutoColor inverts the
' stored flag, and SetBlackFonts re-runs the flag setup to publish the new value. Errors in setup
' and toggle are logged and not rethrown.
Imports DMVBLibB

Public Class BlackFontsSettings

    Public Sub InitializeBlackFonts(Optional ByVal hostApp As Microsoft.Office.Interop.Excel.Application = Nothing)
        SetupBlackFonts()
        SetupPictureFontColor()
    End Sub

    Private Function GetBlackFonts() As Boolean

        Dim blackFontsValue As String

        blackFontsValue = mDOM.BlackFontsProduct.DMProductGetRegKeyValueStr("BlackFonts", False, oDMVBLib.iConst.dmProductCodeNamesPresLinkXL, DMUtilities.Win.HKEY_CURRENT_USER)

        ' An empty string means the value was never stored. The default from mDOM.BlackFontsMAC is
        ' saved, and the registry is read again, so the stored and returned values agree.
        If blackFontsValue = "" Then
            SaveBlackFonts(mDOM.BlackFontsMAC)
            GetBlackFonts = oDMVBLib.iString.ConvertToBool(mDOM.BlackFontsProduct.DMProductGetRegKeyValueStr("BlackFonts", False, oDMVBLib.iConst.dmProductCodeNamesPresLinkXL, DMUtilities.Win.HKEY_CURRENT_USER))
        Else
            GetBlackFonts = oDMVBLib.iString.ConvertToBool(blackFontsValue)
        End If
    End Function

    Private Sub SetBlackFonts(ByVal value As Boolean)

        Try
            ' CStr writes the Boolean as "True" or "False". SetupBlackFonts then reads it back and
            ' pushes it to the settings manager.
            oDMVBLib.iProduct.DMProductSetRegKeyValue("BlackFonts", CStr(value), False, oDMVBLib.iConst.dmProductCodeNamesPresLinkXL, DMUtilities.Win.HKEY_CURRENT_USER)
            SetupBlackFonts()
        Catch
            EvtaTra.Utilities.Logger.LogError(Err.Description)

        End Try

    End Sub

    Private Function GetPictureFontColor() As Integer

        Dim pictureFontColorValue As String

        pictureFontColorValue = mDOM.BlackFontsProduct.DMProductGetRegKeyValueStr("PictureFontColor", False, oDMVBLib.iConst.dmProductCodeNamesPresLinkXL, DMUtilities.Win.HKEY_CURRENT_USER)

        ' Uses the same seed-then-reread pattern as GetBlackFonts. CInt throws on a non-numeric
        ' stored value, and SetupPictureFontColor catches and logs that error.
        If pictureFontColorValue = "" Then
            SetPictureFontColor(PictureFontColorMAC)
            GetPictureFontColor = CInt(mDOM.BlackFontsProduct.DMProductGetRegKeyValueStr("PictureFontColor", False, oDMVBLib.iConst.dmProductCodeNamesPresLinkXL, DMUtilities.Win.HKEY_CURRENT_USER))
        Else
            GetPictureFontColor = CInt(pictureFontColorValue)
        End If
    End Function

    Private Function PictureFontColorMAC() As Integer

        Dim MACStr As String
        ' Reads with an empty product code and an explicit hive handle, unlike the per-user reads
        ' elsewhere in this class.
        MACStr = mDOM.BlackFontsProduct.DMProductGetRegKeyValueStr("PictureFontColorMAC", False, "", &H80000002)

        If MACStr = "" Then
            ' With no stored default, black is used. Its OLE value is 0.
            PictureFontColorMAC = Drawing.ColorTranslator.ToOle(Drawing.Color.Black)
        Else
            PictureFontColorMAC = CInt(MACStr)
        End If
    End Function

    Private Sub SetupBlackFonts()
        'retrieve the setting from the registry, and put it into the COI
        Dim value As Boolean

        Try
            value = GetBlackFonts()
            mDOM.SettingsMgr.SetSetting("RalroMex.PPTBlackFont", value)
        Catch
            EvtaTra.Utilities.Logger.LogError(Err.Description)

        End Try

    End Sub

    Private Sub SaveBlackFonts(ByVal setValue As Boolean)
        'save the setting to the registry, and save the setting to the COI
        oDMVBLib.iProduct.DMProductSetRegKeyValue("BlackFonts", CStr(setValue), False, oDMVBLib.iConst.dmProductCodeNamesPresLinkXL, DMUtilities.Win.HKEY_CURRENT_USER)
        ' Writes the settings manager directly. On first run, SetupBlackFonts sets the same key
        ' again with the re-read value.
        mDOM.SettingsMgr.SetSetting("RalroMex.PPTBlackFont", setValue)
    End Sub

    Private Sub SetPictureFontColor(ByVal fontColor As Integer)
        oDMVBLib.iProduct.DMProductSetRegKeyValue("PictureFontColor", CStr(fontColor), False, oDMVBLib.iConst.dmProductCodeNamesPresLinkXL, DMUtilities.Win.HKEY_CURRENT_USER)
        ' Publishes the color as a hex string, in the same form SetupPictureFontColor uses.
        SetColorSwatchColor(fontColor, "RalroMex.PPTPictureFontColor")
    End Sub

    Private Sub SetupPictureFontColor()
        'retrieve the setting from the registry, and put it into the COI
        Dim pictureFontColorValue As Integer

        Try
            pictureFontColorValue = GetPictureFontColor()
            SetColorSwatchColor(pictureFontColorValue, "RalroMex.PPTPictureFontColor")
        Catch
            EvtaTra.Utilities.Logger.LogError(Err.Description)

        End Try

    End Sub

    Public Sub ToggleAutoColor()
        Dim autoColor As Boolean

        autoColor = GetBlackFonts()
        ' Reads the current flag, which seeds a default if none is stored, then writes its
        ' inverse.
        SetBlackFonts(Not autoColor)

    End Sub

    Private Sub SetColorSwatchColor(ByVal colorValue As Integer, ByVal colorCoiSetting As String)

        Dim hexStr As String

        ' A stored dmNoColor is swapped for dmNoColorColor, so dmNoColor never reaches the hex conversion.
        If colorValue = dmNoColor Then
            hexStr = iString.RGBTo32BitHex(dmNoColorColor)
        Else
            hexStr = iString.RGBTo32BitHex(colorValue)
        End If

        mDOM.SettingsMgr.SetSetting(colorCoiSetting, hexStr)

    End Sub

End Class
