Imports System.IO
Imports DMUtilities

Partial Public Class iFileLocations
    Implements DMVBLibB.Interfaces.ITemplatesFileLocations

    Private Const dmMarkups As String = "Markups"
    Private Const dmRegBelreVoDir As String = "BelreVoDir"

    Private Const dmSettingsFolderName As String = "Settings"
    Private Const dmMetadataFolderName As String = "MetaData"
    Private Const dmCacheFolderName As String = "CACHE"
    Private Const dmTemplatesFolderName As String = "Templates"
    Private Const dmRegBelreVoCacheDir As String = "CacheDir"
    Private Const dmGlobalFolderName As String = "Global"

    Public ReadOnly Property BackupDirectory As String
        Get
            ' Backups have no folder of their own. This is whatever SettingsPath(False)
            ' returns.
            Return SettingsPath(False)
        End Get
    End Property

    Public Function UpdatesPresLinkMetadataPath() As String Implements Interfaces.ITemplatesFileLocations.UpdatesPresLinkMetadataPath
        Return BuildPresLinkPath(UpdatesMetadataPath(), dmMetadataFolderName)
    End Function

    Public Function UpdatesPresLinkTemplatesPath() As String Implements Interfaces.ITemplatesFileLocations.UpdatesPresLinkTemplatesPath
        Return BuildPresLinkPath(PresLinkServerRootPath, dmTemplatesFolderName)
    End Function

#Region "Admin User Data Folder"
    Public Function ServerFilePath(Optional vForDisplay As Boolean = False) As String
        Dim sAdminPath As String = ""
        Dim BF As Boolean = False

        ' Lookup order: the user-level admin hotkeys folder, then the machine-level one, then
        ' the user and machine admin data path values. The first source that yields a
        ' non-empty value wins.
        BF = iRegistry.GetValueC(Win.HKEY_CURRENT_USER, "SOFTWARE\BelreVo\File Locations", "AdminHotkeysDir", sAdminPath, True)

        ' A value that is found but empty counts as missing, so the next source is still
        ' tried.
        If BF = False Or sAdminPath = "" Then
            BF = iRegistry.GetValueC(Win.HKEY_LOCAL_MACHINE, "SOFTWARE\BelreVo\File Locations", "AdminHotkeysDir", sAdminPath, True)
        End If

        If BF = False Or sAdminPath = "" Then
            BF = iRegistry.GetValueC(Win.HKEY_CURRENT_USER, "SOFTWARE\BelreVo\RalroMex\Registry", "AdminUserDataPath", sAdminPath, True)
        End If

        If BF = False Or sAdminPath = "" Then
            BF = iRegistry.GetValueC(Win.HKEY_LOCAL_MACHINE, "SOFTWARE\BelreVo\RalroMex\Registry", "DefAdminUserDataPath", sAdminPath, True)
        End If

        ' BF reflects only the last lookup tried. When every source fails, callers get the
        ' literal "NONE" rather than an empty string, so they must test for that marker.
        If BF Then
            ServerFilePath = iString.FormatPath(sAdminPath, vForDisplay)
        Else
            ServerFilePath = "NONE"
        End If

    End Function
#End Region


    Private Shared Function FileLocation(vName As String) As String
        Return New BelreVo.Interop.FDSSettingsDLL.FDSFileLocationsClass().getFileLocationsDirectory(vName)
    End Function

    ''' <summary>
    ''' A folder of the library by its iScreen constant (msfile: the user's settings files).
    ''' </summary>
    Default Public ReadOnly Property Item(vLocation As Integer) As String
        Get
            Select Case vLocation
                Case iScreen.msfile
                    Return SettingsPath(False)
                Case Else
                    Return AppDataLocation
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The user's data folder of the program (BelreVoDir of the file locations).
    ''' </summary>
    Public ReadOnly Property RalroMexRootPath As String
        Get
            Return FileLocation(dmRegBelreVoDir)
        End Get
    End Property

    ''' <summary>
    ''' Where the user's settings files lie: RalroMex\Settings in the user's data folder, created
    ''' when missing; for display, ending in a slash.
    ''' </summary>
    Public Function SettingsPath(Optional vForDisplay As Boolean = False) As String
        Dim folder As String = Path.Combine(RalroMexRootPath, "RalroMex", dmSettingsFolderName)
        Directory.CreateDirectory(folder)
        Return If(vForDisplay, iString.FormatPath(folder, True), folder)
    End Function

    ''' <summary>
    ''' The modeling tool pack's own files (its auxiliary folder): RalroMex\ModelingToolPack in the
    ''' user's data folder, created when missing.
    ''' </summary>
    Public Function ToolPackAuxFolderPath() As String
        Dim folder As String = Path.Combine(RalroMexRootPath, "RalroMex", "ModelingToolPack")
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' TalviDex's own files (its auxiliary folder): RalroMex\FastTrack in the user's data folder,
    ''' created when missing.
    ''' </summary>
    Public Function FastTrackAuxFolderPath() As String
        Dim folder As String = Path.Combine(RalroMexRootPath, "RalroMex", "FastTrack")
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Public ReadOnly Property AppDataLocation As String Implements Interfaces.ITemplatesFileLocations.AppDataLocation
        Get
            Return Path.Combine(RalroMexRootPath, "RalroMex")
        End Get
    End Property

    Public ReadOnly Property PresLinkLocalRootPath As String Implements Interfaces.ITemplatesFileLocations.PresLinkLocalRootPath
        Get
            Return Path.Combine(FileLocation(dmRegBelreVoCacheDir), "PresLink")
        End Get
    End Property

    Public ReadOnly Property PresLinkLocalTemplatesPath As String Implements Interfaces.ITemplatesFileLocations.PresLinkLocalTemplatesPath
        Get
            Return BuildPresLinkPath(PresLinkLocalRootPath, dmTemplatesFolderName)
        End Get
    End Property

    Public ReadOnly Property PresLinkLocalMetadataPath As String Implements Interfaces.ITemplatesFileLocations.PresLinkLocalMetadataPath
        Get
            Return BuildPresLinkPath(PresLinkLocalRootPath, dmMetadataFolderName)
        End Get
    End Property

    ''' <summary>
    ''' The firm's shared PresLink folder: the PresLinkServerRoot file location (by default a
    ''' folder of that name in the user's data folder).
    ''' </summary>
    Public ReadOnly Property PresLinkServerRootPath As String Implements Interfaces.ITemplatesFileLocations.PresLinkServerRootPath
        Get
            Return FileLocation("PresLinkServerRoot")
        End Get
    End Property

    ''' <summary>
    ''' Points the firm's shared PresLink folder (the PresLinkServerRoot file location) at vRootPath.
    ''' </summary>
    Public Sub SetUpdatesPresLinkRootPath(vRootPath As String)
        Dim settings As New BelreVo.Interop.FDSSettingsDLL.FDSSettingsClass()
        Try
            settings.open("FileLocations", BelreVo.Interop.FDSSettingsDLL.FDSSettingsConstants.FDS_RA, BelreVo.Interop.FDSSettingsDLL.FDSSettingsConstants.FDS_RW)
            settings.setStringValue("PresLinkServerRoot", vRootPath)
        Finally
            settings.close()
        End Try
    End Sub

    ''' <summary>
    ''' Where the updates of the metadata come from: the server's root.
    ''' </summary>
    Private Function UpdatesMetadataPath() As String
        Return PresLinkServerRootPath
    End Function

    Private Shared Function BuildPresLinkPath(vRoot As String, vFolderName As String) As String
        Return Path.Combine(vRoot, vFolderName)
    End Function

    ''' <summary>
    ''' PresLink's working folder for temporary files, in the local PresLink folder; created when
    ''' missing.
    ''' </summary>
    Public ReadOnly Property PresLinkFolderCache As String
        Get
            Dim folder As String = Path.Combine(PresLinkLocalRootPath, dmCacheFolderName)
            Directory.CreateDirectory(folder)
            Return folder
        End Get
    End Property
End Class
