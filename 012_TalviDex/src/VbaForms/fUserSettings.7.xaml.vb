Option Strict Off
Imports EvtaTra.UIControls.VBCompatibleControls

Namespace VbaForms

    Partial Public Class fUserSettings
        Inherits DMVBLibB.ValidSettingCompatibleWindow

    End Class

End Namespace
