' Reads and writes the PresLink PowerPoint user settings through the DMVBLib product object's
' registry-key calls, and maps link destination and source file type codes to the ids, names and
' messages that other code shows or stores. Most settings go through the private StrSetting,
' SetSetting and BoolSetting helpers, which fix the product name to the PowerPoint code name and
' the hive to the current user. A few accessors call the product object directly with another
' product name or path instead. Reads fall back to a default when a value is missing or cannot be
' parsed. The module keeps no state of its own, so oDMVBLib, oDMLinkLib and SettingsMgr in mDOM
' must be set before any member here is called.
Imports System.IO
Imports DMVBLibB
Imports BelreVo.Interop.CoiDirector
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
<System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage>
Module mPL

	#Region "Properties"

	''' <summary>
	''' Turns a report destination type into its short action id. Any type without a case, including
	''' an unknown value, yields an empty string rather than an error.
	''' </summary>
	Private Function DMDestActionIdText(dest As Integer) As String

        Select Case dest
            Case DMLinkLib.dmReportDestType.dmReportDestPicture
                Return "Picture"
            Case DMLinkLib.dmReportDestType.dmReportDestTable
                Return "PPTTable"
            Case DMLinkLib.dmReportDestType.dmReportDestText
                Return "Text"
            Case DMLinkLib.dmReportDestType.dmReportDestXL
                Return "XLS"
            Case DMLinkLib.dmReportDestType.dmReportDestXLC
                Return "XLC"
            Case DMLinkLib.dmReportDestType.dmReportDestMSGraph
                Return "MSGraph"
            Case Else
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' Adds the "As" prefix only when a short id exists, so a table destination gives "AsPPTTable"
    ''' while an unknown type gives "" and not a bare "As".
    ''' </summary>
    Function DMFullDestActionIdText(dest As Integer) As String

        Dim ret As String = DMDestActionIdText(dest)
        If String.IsNullOrEmpty(ret) Then
            Return ""
        Else
            Return "As" & ret
        End If

    End Function

    Public Function ActiveTemplateName() As String
        Return oDMVBLib.iProduct.ActiveTemplateName()
    End Function

    Public Sub SetActiveTemplateName(ByVal vVal As String)
        oDMVBLib.iProduct.SetActiveTemplateName(vVal)
    End Sub

    Public ReadOnly Property dmActiveTemplatePath() As String
        Get
            ' The active template's file is looked for in the local templates folder, not on the
            ' server. The server copies reach this folder through the template update check.
            Return Path.Combine(oDMVBLib.iFileLocations.PresLinkLocalTemplatesPath, ActiveTemplateName)
        End Get
    End Property

    Public Function PictureFontColor() As Integer
        Return oDMLinkLib.iConst.PictureFontColor()
    End Function

    Public Function GetAdminPwd() As String
        ' Reads the "P" value with its own product name and hive arguments, unlike the
        ' PowerPoint-scoped helpers further down.
        Return oDMVBLib.iProduct.DMProductGetRegKeyValueStr("P", False, "", -2147483646)
    End Function

    Public Sub SetAdminPwd(ByVal vVal As String, ByVal vEncrypt As Boolean)
        ' The caller chooses whether the value is encrypted. It is written under the PowerPoint
        ' product name in the current-user hive, which is passed as a string.
        oDMVBLib.iProduct.DMProductSetRegKeyValue("P", vVal, vEncrypt, oDMVBLib.iConst.dmProductCodeNamesPresLinkPPT, CStr(CInt(DMUtilities.Win.HKEY_CURRENT_USER)))
    End Sub

    Public Function DaysBWChecks() As Integer
        ' Reads under the Excel product name, not the PowerPoint one. CInt throws when the stored
        ' text is not numeric, so this has none of the fallback that BoolSetting and
        ' XLNonTransparentChartFontColor provide.
        Return CInt(oDMVBLib.iProduct.DMProductGetRegKeyValueStr("DaysBWChecks",
                                                                     False,
                                                                     oDMVBLib.iConst.dmProductCodeNamesPresLinkXL,
                                                                     CInt(DMUtilities.Win.HKEY_CURRENT_USER)))
    End Function

    ''' <summary>
    ''' Determine if we should mirror the entire server template
    ''' </summary>
    ''' <returns>True if should mirror entire template</returns>
    <Obsolete("Use ITemplateSettings.ShouldMirrorServer instead.")>
    Public Function ShouldMirrorServer() As Boolean
        ' Kept only as a pass-through to the template registry settings from the PowerPoint
        ' service collection.
        Return DMPresLinkPPT.Configuration.PowerPointServiceCollection.GetTemplateRegistrySettings().ShouldMirrorServer()
    End Function

    Public Function LastFillColor() As Integer
        Return oDMVBLib.iProduct.LastFillColor()
    End Function

    Public Sub SetLastFillColor(vVal As Integer)
        ' The setting name passed here must match the one that SetLastColorSettings in mMenus
        ' gives InitializeLastColorSettings, or the colour menus will start from a different
        ' stored value. The same holds for the border and text setters below.
        oDMVBLib.iProduct.SetLastFillColor(vVal, SettingsMgr, "RalroMex.PPTLastFillColor")
    End Sub

    Public Function LastBorderColor() As Integer
        Return oDMVBLib.iProduct.LastBorderColor()
    End Function

    Public Sub SetLastBorderColor(vVal As Integer)
        oDMVBLib.iProduct.SetLastBorderColor(vVal, SettingsMgr, "RalroMex.PPTLastBorderColor")
    End Sub

    Public Function LastTextColor() As Integer
        Return oDMVBLib.iProduct.LastTextColor()
    End Function

    Public Sub SetLastTextColor(vVal As Integer)
        oDMVBLib.iProduct.SetLastTextColor(vVal, SettingsMgr, "RalroMex.PPTLastTextColor")
    End Sub

    Public Function InsSlidesLastBrowseDir() As String

        Try

            Dim ret = oDMVBLib.iProduct.DMProductGetRegKeyValueStr("InsSlidesLastBrowseDir")
            ' A stored folder is returned only if it is non-blank and still exists on disk. A
            ' deleted or renamed folder therefore falls through to My Documents.
            If Not String.IsNullOrWhiteSpace(ret) AndAlso Directory.Exists(ret) Then
                Return ret
            End If

        Catch ex As Exception

            Logger.LogError(ex)

        End Try

        ' Also reached when reading the setting throws, because the error is logged and not
        ' rethrown.
        Return oDMVBLib.iFile.MyDocumentsFolderPath

    End Function

    Public Sub SetInsSlidesLastBrowseDir(vVal As String)
        oDMVBLib.iProduct.DMProductSetRegKeyValue("InsSlidesLastBrowseDir", vVal, False, "Registry\PresLink", CInt(DMUtilities.Win.HKEY_CURRENT_USER))
    End Sub

    Public Function InsSlidesSharePointLastBrowseDir() As String
        Try
            ' Read from the same "Registry\PresLink" path that the setter writes to.
            Dim ret = oDMVBLib.iProduct.DMProductGetRegKeyValueStr("InsSlidesSharePointLastBrowseDir", False, "Registry\PresLink", CInt(DMUtilities.Win.HKEY_CURRENT_USER))
            ' No existence check is made here; any non-blank text is returned as stored, and blank
            ' text or an error gives "".
            If Not String.IsNullOrWhiteSpace(ret) Then
                Return ret
            End If
        Catch ex As Exception

            Logger.LogError(ex)

        End Try

        Return ""
    End Function

    Public Sub SetInsSlidesSharePointLastBrowseDir(vVal As String)
        oDMVBLib.iProduct.DMProductSetRegKeyValue("InsSlidesSharePointLastBrowseDir", vVal, False, "Registry\PresLink", CInt(DMUtilities.Win.HKEY_CURRENT_USER))
    End Sub

    ''' <summary>
    ''' Whether the user asked not to be warned again when a cell is exported as text to a table.
    ''' </summary>
    Public Function SuppressWarningOnExportCellAsTextToTable() As Boolean
        ' Defaults to False, so the warning is shown until the user turns it off.
        Return BoolSetting(mConst.dmRegSuppressWarningOnExportCellAsTextToTable, False)
    End Function

    Public Sub SetSuppressWarningOnExportCellAsTextToTable(vVal As Boolean)
        SetSetting(mConst.dmRegSuppressWarningOnExportCellAsTextToTable, CStr(vVal))
    End Sub

    ''' <summary>
    ''' When the server's templates were last checked for updates (as iDate2.MakeDMDateTime
    ''' writes it); empty when never.
    ''' </summary>
    Public Function LastUpdate() As String
        ' Returns the raw stored text with no parsing; callers turn it into a date themselves.
        Return StrSetting(mConst.dmRegLastUpdate)
    End Function

    Public Sub SetResolveVersion(vVal As Boolean)
        ' CStr of a Boolean stores "True" or "False", which BoolSetting reads back through
        ' Boolean.TryParse.
        SetSetting(mConst.dmRegResolveVersion, CStr(vVal))
    End Sub

    Public Sub SetHoverPreviews(vVal As Boolean)
        oDMVBLib.iProduct.DMProductSetRegKeyValue("EnableHoverPreviews", CStr(vVal), False, oDMVBLib.iConst.dmProductCodeNamesPresLinkPPT, CInt(DMUtilities.Win.HKEY_CURRENT_USER))
    End Sub


    ' The settings below live beside the others under the PresLink PowerPoint product key, under
    ' mConst's names; a value never written reads as the stated default ("1"/"0" or "True"/"False").
    Friend Function BoolSetting(vName As String, vDefault As Boolean) As Boolean
        ' Numeric text is tried first: "1" and "-1" give True and "0" gives False. CInt rounds, so
        ' "0.4" gives False and "2.5" gives True. Anything else goes to Boolean.TryParse, which
        ' accepts "True" or "false" in any case. Empty or unreadable text returns vDefault,
        ' because IsNumeric("") is False and the parse fails.
        Dim value As String = StrSetting(vName)
        Dim result As Boolean
        If IsNumeric(value) Then Return CInt(value) <> 0
        Return If(Boolean.TryParse(value, result), result, vDefault)
    End Function

    Private Function StrSetting(vName As String) As String
        ' Every helper read uses the PowerPoint product code name and the current-user hive, so a
        ' name must be written through SetSetting to be found here.
        Return oDMVBLib.iProduct.DMProductGetRegKeyValueStr(vName, False, oDMVBLib.iConst.dmProductCodeNamesPresLinkPPT, CInt(DMUtilities.Win.HKEY_CURRENT_USER))
    End Function

    Private Sub SetSetting(vName As String, vVal As String)
        oDMVBLib.iProduct.DMProductSetRegKeyValue(vName, vVal, False, oDMVBLib.iConst.dmProductCodeNamesPresLinkPPT, CInt(DMUtilities.Win.HKEY_CURRENT_USER))
    End Sub

    Public Function BlackFonts() As Boolean
        Return BoolSetting(mConst.dmRegBlackFonts, False)
    End Function

    Public Sub SetBlackFonts(vVal As Boolean)
        SetSetting(mConst.dmRegBlackFonts, CStr(vVal))
    End Sub

    Public Function CheckForTemplateUpdates() As Boolean
        ' Defaults to True, so an unset value does not on its own stop IsTemplateUpdateNeeded; the
        ' path, admin and timing checks still decide.
        Return BoolSetting(mConst.dmRegCheckForTemplateUpdates, True)
    End Function

    Public Function CopyWithXLPrinter() As Boolean
        Return BoolSetting(mConst.dmRegCopyWithXLPrinter, False)
    End Function

    Public Sub SetCopyWithXLPrinter(vVal As Boolean)
        SetSetting(mConst.dmRegCopyWithXLPrinter, CStr(vVal))
    End Sub

    Public Function CopyWithXLChartPrinter() As Boolean
        Return BoolSetting(mConst.dmRegCopyWithXLChartPrinter, False)
    End Function

    Public Sub SetCopyWithXLChartPrinter(vVal As Boolean)
        SetSetting(mConst.dmRegCopyWithXLChartPrinter, CStr(vVal))
    End Sub

    Public Function CopyWithXLGroupPrinter() As Boolean
        Return BoolSetting(mConst.dmRegCopyWithXLGroupPrinter, False)
    End Function

    Public Sub SetCopyWithXLGroupPrinter(vVal As Boolean)
        SetSetting(mConst.dmRegCopyWithXLGroupPrinter, CStr(vVal))
    End Sub

    Public Function ProhibitSayOKXLScreen() As Boolean
        Return BoolSetting(mConst.dmRegProhibitSayOKXLScreen, False)
    End Function

    Public Function PreserveNumberFormatting() As Boolean
        ' One of the two bool settings here that default to True when never written; the other is
        ' CheckForTemplateUpdates.
        Return BoolSetting(mConst.dmRegPreserveNumberFormatting, True)
    End Function

    ''' <summary>
    ''' The text of the entry chosen in the settings form's list; empty when never chosen.
    ''' </summary>
    Public Function PictureBackColorBehavior() As String
        Return StrSetting(mConst.dmRegPictureBackColorBehavior)
    End Function

    Public Function PictureBorderColorBehavior() As String
        ' Like the back colour behaviour, this returns the stored text, which is empty when
        ' nothing has been saved.
        Return StrSetting(mConst.dmRegPictureBorderColorBehavior)
    End Function

    Public Sub SetPictureBackColorBehavior(vVal As String)
        SetSetting(mConst.dmRegPictureBackColorBehavior, vVal)
    End Sub

    Public Sub SetPictureBorderColorBehavior(vVal As String)
        SetSetting(mConst.dmRegPictureBorderColorBehavior, vVal)
    End Sub

    Public Function XLNonTransparentChartFontColor() As Integer
        Dim value = StrSetting(mConst.dmRegXLNonTransparentChartFontColor)
        ' Non-numeric or empty text gives 0 instead of throwing.
        Return If(IsNumeric(value), CInt(value), 0)
    End Function

    Public Function EmbeddedDocCloseMethod() As mConst.EmbeddedDocCloseMethod
        Dim value = StrSetting(mConst.dmRegEmbeddedDocCloseMethod)
        ' A missing value gives ChooseByBitness. A numeric value is cast to the enum without a
        ' range check, so an undefined number comes through as it is.
        Return If(IsNumeric(value), CType(CInt(value), mConst.EmbeddedDocCloseMethod), mConst.EmbeddedDocCloseMethod.ChooseByBitness)
    End Function

    ''' <summary>
    ''' The application a source of the given file type opens in; 0 for none.
    ''' </summary>
    Public Function AppType(vFileType As Integer) As Integer
        Select Case vFileType
            ' All three Excel source kinds open in the same application type.
            Case DMVBLibB.mConst.dmSrcFileTypeXLRanges, DMVBLibB.mConst.dmSrcFileTypeXLCharts, DMVBLibB.mConst.dmSrcFileTypeXLGroups
                Return DMVBLibB.mConst.dmSrcAppTypeXL
            Case DMVBLibB.mConst.dmSrcFileTypePPTOpen
                Return DMVBLibB.mConst.dmSrcAppTypePPTOpen
            Case DMVBLibB.mConst.dmSrcFileTypePPTStd
                Return DMVBLibB.mConst.dmSrcAppTypePPTStd
            Case DMVBLibB.mConst.dmSrcFileTypeHTML
                Return DMVBLibB.mConst.dmSrcAppTypeIE
            Case Else
                ' Any file type without a case, such as HTML being matched but PPTOpen variants
                ' aside, returns 0 so callers can tell that no application applies.
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' The name a source type is listed by in the Edit Source window (its constant's name; PPTOpen:
    ''' slides of presentations, open or closed).
    ''' </summary>
    Public Function DMSrcTypeStr(vFileType As Integer) As String
        Select Case vFileType
            ' Any type without a case returns "", so dmSrcFileTypePPTStd and HTML get no listed
            ' name.
            Case DMVBLibB.mConst.dmSrcFileTypeUnchanged : Return "Unchanged"
            Case DMVBLibB.mConst.dmSrcFileTypeXLRanges : Return "Excel ranges"
            Case DMVBLibB.mConst.dmSrcFileTypeXLCharts : Return "Excel charts"
            Case DMVBLibB.mConst.dmSrcFileTypeXLGroups : Return "Excel groups"
            Case DMVBLibB.mConst.dmSrcFileTypePPTOpen : Return "PowerPoint slides"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' What a locate result tells the user (the library's messages, as the Excel add-in shows them).
    ''' </summary>
    Public Function LocateResultMsg(vResult As Integer, Optional vSrcAppType As Integer = 0, Optional vShowName As Boolean = False, Optional vFileName As String = "", Optional vAddr As String = "", Optional vEmbedded As Boolean = False, Optional vFriendly As String = "", Optional vIndex As Integer = -1, Optional vIsChart As Boolean = False, Optional vIsGroup As Boolean = False, Optional vIsText As Boolean = False, Optional vExtra As String = "", Optional vIsSlide As Boolean = False) As String
        ' Only the result code, the show-name flag and the file name are passed to the library's
        ' message builder.
        Return DMVBLibB.iVBLibConst2.LocateResultMsg(vResult, vShowName, vFileName)
    End Function

    Public Sub MsgTestResult(vResult As Integer, vSrcAppType As Integer)
        ' Shows the message with a period added, in an OK-only box under the plain caption, and
        ' passes an empty first argument to DMMsgBox.
        DMVBLibB.iScreen.DMMsgBox("", LocateResultMsg(vResult, vSrcAppType) & ".", MsgBoxStyle.OkOnly, mConst.dmPlainCaption())
    End Sub

#End Region 'Properties


End Module
End Namespace
