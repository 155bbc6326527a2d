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

End Class
