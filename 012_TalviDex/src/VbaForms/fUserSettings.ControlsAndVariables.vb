Imports EvtaTra.UIControls.VBCompatibleControls
#Region " Usings "

Imports System.Windows.Controls

Imports EvtaTra.UIControls

Imports Microsoft.VisualBasic.CompilerServices

#End Region 'Usings 

Namespace VbaForms

Partial Public Class fUserSettings
    Inherits DMVBLibB.ValidSettingCompatibleWindow

#Region " Controls & Variables "
#End Region 'Controls & Variables  
End Class
End Namespace
