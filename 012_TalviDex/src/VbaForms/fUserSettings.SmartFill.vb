Imports DMCoiCom_NET
Imports BrataRex
Imports DMFastTrack.ExpeditedService
Imports Microsoft.Win32
Imports DMFastTrack.Helpers.EvtaTra.UIControls
Imports HWND = System.IntPtr

Namespace VbaForms
Partial Public Class fUserSettings
    Inherits DMVBLibB.ValidSettingCompatibleWindow

    'SmartFill Settings

End Class
End Namespace
