Imports EvtaTra.UIControls
Imports EvtaTra.Utilities
Imports EvtaTra.Utilities.ExtensionMethods
Imports DMUtilities
Imports DMUtilities.AtlasSettings
Imports DMUtilities.StorageManager
Imports Newtonsoft.Json.Linq

''' <summary>
''' Base class for save managers whose backups go to mDOM.oFileLocations.BackupDirectory.
''' </summary>
Public MustInherit Class UserSettingsHotkeySaveManager
    Inherits BackupSaveManager

    ''' <summary>
    ''' Hands the dialog info straight to BackupSaveManager, adding no state of its own.
    ''' </summary>
    Public Sub New(ByVal dialogInfo As SaveDialogInfo)
        MyBase.New(dialogInfo)
    End Sub

    ''' <summary>
    ''' Fixes the backup location for every derived save manager, so subclasses need not override
    ''' it.
    ''' </summary>
    Public Overrides ReadOnly Property BackupDirectory As String
        Get
            ' Read from mDOM on each access rather than stored, so a changed location shows up on
            ' the next read.
            Return mDOM.oFileLocations.BackupDirectory
        End Get
    End Property
End Class
