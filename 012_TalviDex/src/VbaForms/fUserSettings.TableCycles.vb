' Forwards the WPF Checked events of two radio buttons to same-named parameterless handlers on
' this window, dropping the sender and event arguments so those handlers can also be called
' directly.
Imports System.Windows
Imports System.Windows.Controls
Imports DMInterfaces
Imports DMLib
Imports DMLib.Undo
Imports DMLib.ValidSetting
Imports EvtaTra
Imports EvtaTra.Stylers
Imports EvtaTra.UIControls.VBCompatibleControls
Imports DMUtilities

Namespace VbaForms

    Partial Public Class fUserSettings
        Inherits DMVBLibB.ValidSettingCompatibleWindow

        ''' <summary>
        ''' Checked fires only when the button becomes checked, never on unchecking.
        ''' </summary>
        Private Sub QArbtnCustomTableSC_OnChecked(sender As Object, e As RoutedEventArgs) Handles QArbtnCustomTableSC.Checked
            QArbtnCustomTableSC_Checked()
        End Sub

        Private Sub QArbtnEveryOtherSC_OnChecked(sender As Object, e As RoutedEventArgs) Handles QArbtnEveryOtherSC.Checked
            QArbtnEveryOtherSC_Checked()
        End Sub

    End Class
End Namespace
