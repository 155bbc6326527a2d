Imports DMVBLibB_NET
Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.UIControls
Imports DMDMSLib_NET.DMDMSLib

Partial Public Class fUserSettings 
    Inherits DMVBLibB.ValidSettingCompatibleWindow

End Class
