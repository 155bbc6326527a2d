Imports DMVBLibB
Imports EvtaTra.UIControls.VBCompatibleControls

Partial Public Class fUserSettings

    Inherits ValidSettingCompatibleWindow
#Region "   Fields - XAML"

#End Region

End Class
