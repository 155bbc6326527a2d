' Dialog answered by OK or Cancel, each of which sets DialogResult so that ShowDialog closes and
' returns True or False to the caller.
Imports BrataRex
Imports DMVBLibB_NET
Imports EvtaTra.UIControls.VBCompatibleControls


Partial Public Class fAssociate

    Public Cancelled As Boolean
    Private gActiveTag As iStdTag
    Private gStdTags As iStdTags
    Private gStdOnly As Boolean
    Private gAssnUIDs As Object


    Private Sub QAbtnCancel_Click() Handles QAbtnCancel.Click

        Me.DialogResult = False

    End Sub


    Private Sub QAbtnOK_Click() Handles QAbtnOK.Click

        Me.DialogResult = True

    End Sub


    ''' <summary>
    ''' Both option buttons route to EnableControls, so the form's controls are rechecked after
    ''' either choice is clicked.
    ''' </summary>
    Private Sub QArbtnAlways_Click() Handles QArbtnAlways.Click

        EnableControls()

    End Sub


    Private Sub QArbtnWithSelected_Click() Handles QArbtnWithSelected.Click

        EnableControls()

    End Sub
End Class
