Imports System.Windows

Imports DisplayError = DMUtilities.ErrorDisplayUtilities
Imports DMFastTrack.SharedCode
Imports DMFastTrack.ViewModels
Imports DMFastTrack.LibCode
Imports DMVBLibB_NET.BusinessLogic

Namespace VbaForms
Partial Public Class fUserSettings
	Inherits DMVBLibB.ValidSettingCompatibleWindow

#Region "Properties"

#End Region

End Class
End Namespace
