' Thin wrappers over the VB library's iProduct object for the active template name and the last
' fill, border and text colours. Each setter passes its value, mDOM.SettingsMgr and its own fixed
' setting key, so mDOM.oDMVBLib must be set first. LocateResultMsg builds the user's message for a
' locate code.
Imports DMLinkLib_NET.diDMLinkLib
Imports EvtaTra
Imports DMVBLibB
Imports GaldaTro
Imports DMXLLibB.iConst2

Friend Module mPL

#Region "Product Specific"

    Public Function ActiveTemplateName() As String
        Return mDOM.oDMVBLib.iProduct.ActiveTemplateName()
    End Function

    Public Function LastFillColor() As Integer
        Return mDOM.oDMVBLib.iProduct.LastFillColor()
    End Function
    Public Sub SetLastFillColor(vVal As Integer)
        ' Each colour has its own key under RalroMex. SettingsMgr may be Nothing if the XL library
        ' has not set it up.
        mDOM.oDMVBLib.iProduct.SetLastFillColor(vVal, mDOM.SettingsMgr, "RalroMex.XLLastFillColor")
    End Sub
    Public Function LastBorderColor() As Integer
        Return mDOM.oDMVBLib.iProduct.LastBorderColor()
    End Function
    Public Sub SetLastBorderColor(vVal As Integer)
        mDOM.oDMVBLib.iProduct.SetLastBorderColor(vVal, mDOM.SettingsMgr, "RalroMex.XLLastBorderColor")
    End Sub
    Public Function LastTextColor() As Integer
        Return mDOM.oDMVBLib.iProduct.LastTextColor()
    End Function
    Public Sub SetLastTextColor(vVal As Integer)
        mDOM.oDMVBLib.iProduct.SetLastTextColor(vVal, mDOM.SettingsMgr, "RalroMex.XLLastTextColor")
    End Sub


    ''' <summary>
    ''' The user's message for a locate result; the other arguments name the source for messages that
    ''' show it.
    ''' </summary>
    Public Function LocateResultMsg(vResult As Integer, vSrcAppType As Integer, vShowName As Boolean, vFileName As String, vAddr As String, vEmbedded As Boolean, vFriendly As String, vIndex As Integer, vIsChart As Boolean, vIsGroup As Boolean, vExtra As String) As String
        ' Only vResult, vShowName and vFileName reach iVBLibConst2.LocateResultMsg, so the message
        ' depends on those three alone.
        Return DMVBLibB.iVBLibConst2.LocateResultMsg(vResult, vShowName, vFileName)
    End Function

#End Region
End Module
