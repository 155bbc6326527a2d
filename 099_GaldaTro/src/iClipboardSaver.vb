Option Strict On
Option Explicit On

Imports EvtaTra.Utilities

''' <summary>
''' This class exists only to be used within a using block.  It saves any existing clipboard
''' data when it's constructed, and upon Disposing() restores it.  This assumes that
''' the clipboard did not have any FORMAT data, only the text version -- indeed, there is no
''' way to also save format and go back that's more successful than getting just the text data.
''' It doesn't seem possible for the calling language (VB via RangeXL) to create this with
''' Friend access as is done in C++ via IDisposable
''' </summary>
Public Class iClipboardSaver
    Inherits EvtaTra.DisposableBase

    Private gClipboardData As String

    ''' <summary>
    ''' The clipboard is captured at construction, so this must be created before anything in the
    ''' block writes to it. Only the text format is read; other formats are not kept.
    ''' </summary>
    Public Sub New()
        gClipboardData = My.Computer.Clipboard.GetText
    End Sub

    Protected Overrides Sub OnDispose()
        'If gClipboardData has no text, the clipboard is cleared instead of calling SetText.
        'Since it blanked out the clipboard on entry we don't need to take extra
        'steps to get rid of any DeepCopy data that may have gotten put on the clipboard by this code.
        If gClipboardData <> "" Then
            My.Computer.Clipboard.SetText(gClipboardData)
        Else
            My.Computer.Clipboard.Clear()
        End If
    End Sub
End Class
