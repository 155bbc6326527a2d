''' <summary>
''' Members of DispatcherBase that hand on to the products and the shared settings.
''' </summary>
Partial Public Class DispatcherBase

    Public Overridable Sub DisplayHotKeyPrint()
        FastTrackDispatcher.DisplayHotKeyPrint()
    End Sub

    ''' <summary>
    ''' True when XLink's option to replace Excel's own cut, copy and paste is on: the user setting
    ''' that XLink's options form writes.
    ''' </summary>
    Protected Function ReplaceNativeCCP() As Boolean
        Dim lSettings = CType(SDMUtilities.Utilities.SettingsWrapper.Online, SDMUtilities.Utilities.BaseSettings)
        Return String.Equals(lSettings.GetStringValue("RalroMex/SourceDocumentManager/UserSettings", DMVBLibB.mConst.dmRegReplaceNativeExcelOps, "False"), "True", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A dynamic part of the ribbon (vControlId, a menu of the product vProductCodeName) is being
    ''' rebuilt: the ribbon is told to ask the director's settings for it again.
    ''' </summary>
    Protected Sub HandlePopupUpdating(vControlId As String, vProductCodeName As String)
        Dim lRibbon = TryCast(CoiDirector, BelreVo.Interop.CoiDirector.ICoiDirectorOffice12DynamicMenuing)
        If lRibbon IsNot Nothing Then lRibbon.InvalidateControl(vControlId)
    End Sub

End Class
