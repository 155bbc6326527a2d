' Fits hot key export into the inherited save flow. The constructor gives SaveDialogInfo the
' default file name, a location, an XML filter and a title. SaveSettingsToFile hands writing to
' fHotKeyManager.SaveHotkeysXML, and the confirmation names the exported file.
Imports System.Windows.Forms
Imports EvtaTra.Configuration
Imports DMUtilities

Public Class HotKeySaveManager
    Inherits UserSettingsHotkeySaveManager

    Public Sub New()
        MyBase.New(New SaveDialogInfo("MyHotKeysXL.xml", mDOM.oFileLocations(iScreen.msfile), "XML Files (*.xml)" + vbNullChar + "*.xml", "xml", "BelreVo -- Hot Key File Export"))
    End Sub

    Public Overrides Function SaveSettingsToFile(vFilename As String) As Boolean
        Return fHotKeyManager.SaveHotkeysXML(vFilename)
    End Function

    Public Overrides Sub ShowExportConfirmationMessage(vFileFullName As String)
        iScreen.DMMsgBox("", "Hot Keys have been successfully exported to the file " + vFileFullName + ".", MsgBoxStyle.Information)
    End Sub
End Class
