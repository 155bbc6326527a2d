Imports System.IO
Imports DMVBLibB
Imports BelreVo.Interop.CoiDirector
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
<System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage>
Module mPL

	#Region "Properties"

	''' <summary>
	''' An unknown destination type returns an empty string.
	''' </summary>
	Private Function DMDestActionIdText(dest As Integer) As String

        Select Case dest
            Case DMLinkLib_NET.dmReportDestType.dmReportDestPicture
                Return "Picture"
            Case DMLinkLib_NET.dmReportDestType.dmReportDestTable
                Return "PPTTable"
            Case DMLinkLib_NET.dmReportDestType.dmReportDestText
                Return "Text"
            Case DMLinkLib_NET.dmReportDestType.dmReportDestXL
                Return "XLS"
            Case DMLinkLib_NET.dmReportDestType.dmReportDestXLC
                Return "XLC"
            Case DMLinkLib_NET.dmReportDestType.dmReportDestMSGraph
                Return "MSGraph"
            Case Else
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' For example, the table destination gives "AsPPTTable". An unknown type returns "" and not
    ''' "As".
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
            ' The active template name is joined onto the local templates folder.
            Return Path.Combine(oDMVBLib.iFileLocations.PresLinkLocalTemplatesPath, ActiveTemplateName)
        End Get
    End Property

    Public Function PictureFontColor() As Integer
        Return oDMLinkLib.iConst.PictureFontColor()
    End Function

    Public Function GetAdminPwd() As String
        Return oDMVBLib.iProduct.DMProductGetRegKeyValueStr("P", False, "", -2147483646)
    End Function

    Public Sub SetAdminPwd(ByVal vVal As String, ByVal vEncrypt As Boolean)
        oDMVBLib.iProduct.DMProductSetRegKeyValue("P", vVal, vEncrypt, oDMVBLib.iConst.dmProductCodeNamesPresLinkPPT, CStr(CInt(DMUtilities.Win.HKEY_CURRENT_USER)))
    End Sub

    Public Function DaysBWChecks() As Integer
        ' CInt throws if the stored value is empty or not numeric. The value is read under the
        ' PresLinkXL product code.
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
        Return DMPresLinkPPT.Configuration.PowerPointServiceCollection.GetTemplateRegistrySettings().ShouldMirrorServer()
    End Function

    Public Function LastFillColor() As Integer
        Return oDMVBLib.iProduct.LastFillColor()
    End Function

    Public Sub SetLastFillColor(vVal As Integer)
        ' These key names match those passed in SetLastColorSettings, so both must change
        ' together.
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
            ' A saved folder is used only if it is non-blank and still exists. Otherwise, and on
            ' any error, My Documents is returned.
            If Not String.IsNullOrWhiteSpace(ret) AndAlso Directory.Exists(ret) Then
                Return ret
            End If

        Catch ex As Exception

            Logger.LogError(ex)

        End Try

        Return oDMVBLib.iFile.MyDocumentsFolderPath

    End Function

    Public Sub SetInsSlidesLastBrowseDir(vVal As String)
        oDMVBLib.iProduct.DMProductSetRegKeyValue("InsSlidesLastBrowseDir", vVal, False, "Registry\PresLink", CInt(DMUtilities.Win.HKEY_CURRENT_USER))
    End Sub

    Public Function InsSlidesSharePointLastBrowseDir() As String
        Try
            ' This value is not checked for existence, and it is blank when unset or when reading
            ' fails.
            Dim ret = oDMVBLib.iProduct.DMProductGetRegKeyValueStr("InsSlidesSharePointLastBrowseDir", False, "Registry\PresLink", CInt(DMUtilities.Win.HKEY_CURRENT_USER))
            If Not String.IsNullOrWhiteSpace(ret) Then
                Return ret
            End If
        Catch ex As Exception

            Logger.LogError(ex)

        End Try

        Return ""
    End Function

    Public Sub SetInsSlidesSharePointLastBrowseDir(vVal As String)
        ' Written to the same HKEY_CURRENT_USER location that InsSlidesSharePointLastBrowseDir
        ' reads.
        oDMVBLib.iProduct.DMProductSetRegKeyValue("InsSlidesSharePointLastBrowseDir", vVal, False, "Registry\PresLink", CInt(DMUtilities.Win.HKEY_CURRENT_USER))
    End Sub

    Public Sub SetHoverPreviews(vVal As Boolean)
        ' CStr stores the flag as "True" or "False".
        oDMVBLib.iProduct.DMProductSetRegKeyValue("EnableHoverPreviews", CStr(vVal), False, oDMVBLib.iConst.dmProductCodeNamesPresLinkPPT, CInt(DMUtilities.Win.HKEY_CURRENT_USER))
    End Sub

#End Region 'Properties


End Module
End Namespace
