Imports System.Windows.Controls
Imports DMUtilities
Imports DMUtilities.DMUtils
Imports EvtaTra.UIControls.VBCompatibleControls

Partial Public Class fStdFont
    Inherits CompatibleWindow

    Dim gEvents As Boolean

    Public Sub New(vOwnerHandler As IntPtr, vStdFonts As Object, vSelFont As String)
        MyBase.New(vOwnerHandler)
        
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Init(vStdFonts, vSelFont)
 
    End Sub

    Private Sub QAchkboxDirect_CheckStateChanged(eventSender As Object, eventArgs As EventArgs)
        
        ' Skipped while gEvents is False, its default; cleared around DoEnabling so changes it
        ' makes cannot re-run this handler.
        If gEvents Then
            gEvents = False
            DoEnabling
            gEvents = True
        End If
    End Sub

    ''' <summary>
    ''' Lists the standard fonts and selects vSelFont; events run from here on.
    ''' </summary>
    Private Sub Init(vStdFonts As Object, vSelFont As String)
        If vStdFonts IsNot Nothing Then
            For Each vFont In vStdFonts
                QAcmbFont.Items.Add(CStr(vFont))
            Next
        End If
        QAcmbFont.SelectedItem = vSelFont
        If QAcmbFont.SelectedIndex < 0 AndAlso QAcmbFont.Items.Count > 0 Then QAcmbFont.SelectedIndex = 0
        DoEnabling()
        gEvents = True
    End Sub

    ''' <summary>
    ''' Where the font goes (selection, sheet, file) is chosen only when it is applied directly.
    ''' </summary>
    Private Sub DoEnabling()
        Dim vDirect As Boolean = QAchkboxDirect.IsChecked.GetValueOrDefault()
        QArbtnSel.IsEnabled = vDirect
        QArbtnSheet.IsEnabled = vDirect
        QArbtnFile.IsEnabled = vDirect
    End Sub

    Private Sub QAbtnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        DialogResult = True
    End Sub

    Private Sub QAbtnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        DialogResult = False
    End Sub
End Class
