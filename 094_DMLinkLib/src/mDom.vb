' Keeps the library's shared state in module-wide fields and builds the link-healing resolver from
' a healer, prompts, a cancelled-authentication handler and SharePoint Online settings.
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline
Imports BelreVo.Office.Productivity.Core
Imports BelreVo.Office.Productivity.Core.Services
Imports DMLinkLib.LinkHealing
Imports BelreVo.Interop
Imports DMVBLibB
Imports diDMVBLib = DMVBLibB.iVBLibPublic

Module mDom

    ''' <summary>
    ''' Code names of the products using the library; it may be Nothing, which RemoveProduct checks
    ''' before removing.
    ''' </summary>
    Public LinkLibProducts As Collection
    Public LinkLibLoaded As Boolean
    Public oDMVBLib As diDMVBLib
    Public oDMDMSLib As diDMDMSLib
    Public bCancel As Boolean

    ''' <summary>
    ''' Result of oDMDMSLib.Create, set once when the iLinkLibPublic constructor first creates the
    ''' DMS library.
    ''' </summary>
    Public IsDmsLibInitialized As Boolean

#Region " Link Healing "

    ''' <summary>
    '''   Creates a LocateSourceVersionResolver.
    ''' </summary>
    ''' <returns>LocateSourceVersionResolver</returns>
    Public Function CreateLocateSourceVersionResolver() As ILocateSourceVersionResolver
        ' oDMDMSLib must already be set, as the iLinkLibPublic constructor does.
        Dim healer As LinkHealer = New LinkHealer(oDMDMSLib.iDMS, New LocalFileVersioning(New LocalFileVersionInfoRepository()))
        Dim timeProvider = New DateTimeProvider()
        ' One settings instance is shared by the handler and the resolver.
        Dim onlineSettings = New SharePointOnlineSettings(DefaultSettingsConnector.Instance, New DateTimeProvider())

        Return New LocateSourceVersionResolver(
                healer,
                New LatestVersionFilePrompt(),
                New SharePointCancelledAuthenticationHandler(New FailedSharePointAuthenticationLinkHealingPrompt(), onlineSettings, timeProvider),
                onlineSettings)
    End Function

#End Region

End Module
