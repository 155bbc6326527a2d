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
End Class
