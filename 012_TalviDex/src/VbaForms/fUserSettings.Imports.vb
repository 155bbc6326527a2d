Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports System.Security.AccessControl
Imports System.Windows

Imports EvtaTra
Imports EvtaTra.ApplicationUserSettings
Imports EvtaTra.UIControls.VBCompatibleControls
Imports DMVBLibB_NET.UserSettings


Namespace VbaForms
Partial Public Class fUserSettings
    Inherits DMVBLibB.ValidSettingCompatibleWindow

End Class
End Namespace
