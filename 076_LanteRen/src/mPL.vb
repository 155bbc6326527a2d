Option Explicit On
Option Strict On

Imports DMUtilities.CultureProvider
Imports DMVBLibB.AtlasColorConstants
Imports DMVBLibB.AtlasTimeConstants
Imports DMLinkLib

''' <summary>
''' Thin wrappers over the product and constant objects; oDMVBLib and oDMLinkLib must be set before
''' any member here is called.
''' </summary>
Friend Module mPL

    ''' <summary>
    ''' Whether a link's source version is to be resolved (asked of the user); once asked, the
    ''' link healing sets it off so the question is not asked again.
    ''' </summary>
    Public ResolveVersion As Boolean = True

    Public Sub SetResolveVersion(ByVal vVal As Boolean)
        ResolveVersion = vVal
    End Sub

    ''' <summary>
    ''' The user's settings, kept by the director's settings manager under the company's prefix;
    ''' one not set (or no manager yet) gives vDefault.
    ''' </summary>
    Public Function ReadSetting(ByVal vName As String, ByVal vDefault As Object) As Object
        Dim lValue As Object = Nothing
        Try
            CType(mDOM.SettingsMgr, Global.DMCoiCom.SettingsMgr).GetSetting(mConst.dmCompany & "." & vName, lValue)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogWarning("Setting " & vName & " not read: " & ex.Message)
        End Try
        Return If(lValue Is Nothing OrElse CStr(lValue) = "", vDefault, lValue)
    End Function

    Public Sub WriteSetting(ByVal vName As String, ByVal vValue As Object)
        CType(mDOM.SettingsMgr, Global.DMCoiCom.SettingsMgr).SetSetting(mConst.dmCompany & "." & vName, vValue)
    End Sub

    'the name of the active template
    Public Function ActiveTemplateName() As String

        Return mDOM.oDMVBLib.iProduct.ActiveTemplateName

    End Function

    '*************************************************************************************
    'PictureFontColor
    'Inputs:     none
    'Returns:    our default font color for pictures
    'Purpose:    so we can easily get this color
    '*************************************************************************************
    Public Function PictureFontColor() As Integer

        Return mDOM.oDMLinkLib.iConst.PictureFontColor

    End Function

    '*************************************************************************************
    'LastFillColor
    'Inputs:     none
    'Returns:    the last interior color user used
    'Purpose:    Keep track of the last interior color the user used
    '*************************************************************************************
    Public Function LastFillColor() As Integer

        Return mDOM.oDMVBLib.iProduct.LastFillColor

    End Function

    '*************************************************************************************
    'SetLastFillColor
    'Inputs:     vVal - the new value of the property
    'Purpose:    Set the vLast Fill Color Index property
    '*************************************************************************************
    Public Sub SetLastFillColor(ByVal vVal As Integer)
        ' SettingsMgr must hold a DMCoiCom.SettingsMgr or Nothing; any other type makes CType
        ' throw an InvalidCastException.
        mDOM.oDMVBLib.iProduct.SetLastFillColor(vVal, CType(mDOM.SettingsMgr, Global.DMCoiCom.SettingsMgr), "RalroMex.WDLastFillColor")
    End Sub

    '*************************************************************************************
    'LastBorderColor
    'Inputs:     none
    'Returns:    the last border color user used
    'Purpose:    Keep track of the last border color the user used
    '*************************************************************************************
    Public Function LastBorderColor() As Integer

        Return mDOM.oDMVBLib.iProduct.LastBorderColor

    End Function

    '*************************************************************************************
    'SetLastBorderColor
    'Inputs:     vVal - the new value of the property
    'Purpose:    Set the vLast Border Color Index property
    '*************************************************************************************
    Public Sub SetLastBorderColor(ByVal vVal As Integer)
        ' Same key as passed to InitializeLastColorSettings in mMenus; change the two together.
        mDOM.oDMVBLib.iProduct.SetLastBorderColor(vVal, CType(mDOM.SettingsMgr, Global.DMCoiCom.SettingsMgr), "RalroMex.WDLastBorderColor")
    End Sub

    '*************************************************************************************
    'LastTextColor
    'Inputs:     none
    'Returns:    the last text color the user used
    'Purpose:    Keep track of the last text color the user used
    '*************************************************************************************
    Public Function LastTextColor() As Integer

        Return mDOM.oDMVBLib.iProduct.LastTextColor

    End Function

    '*************************************************************************************
    'SetLastTextColor
    'Inputs:     vVal - the new value of the property
    'Purpose:    Set the vLast Text Color Index property
    '*************************************************************************************
    Public Sub SetLastTextColor(ByVal vVal As Integer)
        ' Same key as passed to InitializeLastColorSettings in mMenus; keep the two in step.
        mDOM.oDMVBLib.iProduct.SetLastTextColor(vVal, CType(mDOM.SettingsMgr, Global.DMCoiCom.SettingsMgr), "RalroMex.WDLastTextColor")
    End Sub

End Module
