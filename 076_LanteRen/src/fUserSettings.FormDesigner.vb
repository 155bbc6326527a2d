Imports DMVBLibB

Partial Public Class fUserSettings
    Inherits ValidSettingCompatibleWindow

#Region " Form Designer Code "
#End Region

End Class
