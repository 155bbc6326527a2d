' Dialog where the user confirms how many column-header rows and row-label columns a selection
' has, chosen in two combo boxes. Holding down either preview button passes the chosen count, with
' the stored selection gOrigSel, to mColumns.ShowColumnHeaders or mRows.ShowRowLabels, and
' releasing it passes 0. OK and Cancel both only hide the form, and a user close is turned into a
' hide as well. The instance therefore stays alive, so the caller can read the combo selections
' and Cancelled afterwards.
Imports Microsoft.Office.Interop

Friend Class fConfirmHeaders
    Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleForm

    Private gOrigSel As Excel.Range
    Private gRowLabelColumns As Collection
    Private gColHeaderRows As Collection
    ''' <summary>
    ''' Only the Cancel button sets this True; OK leaves it as it is, so the caller checks it once
    ''' the form hides.
    ''' </summary>
    Public Cancelled As Boolean


    '==============================================================================
    Private Sub btnCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCancel.Click

        Cancelled = True
        Hide()

    End Sub


    ''==============================================================================
    Private Sub btnColHeaderRows_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles btnColHeaderRows.MouseDown

        Dim lResponse As Integer

        ' With no list item selected, 0 is used instead of parsing the combo text; selecting the
        ' entry "2" passes 2.
        If Me.cmbColHeaderRows.SelectedIndex > -1 Then
            lResponse = CInt(Me.cmbColHeaderRows.Text)
        Else
            lResponse = 0
        End If
        ' The preview lasts only while the button is held down, because MouseUp calls the same
        ' routine again.
        mColumns.ShowColumnHeaders(gOrigSel, lResponse)

    End Sub


    ''==============================================================================
    Private Sub btnColHeaderRows_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles btnColHeaderRows.MouseUp

        ' Releasing the button passes 0, the same count used when nothing is selected.
        mColumns.ShowColumnHeaders(gOrigSel, 0)

    End Sub


    Private Sub btnOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnOK.Click

        ' Assigning the visible text to SelectedItem makes the selection agree with what is shown
        ' when the text matches a list entry, so callers reading either property see the same
        ' choice.
        Me.cmbColHeaderRows.SelectedItem = Me.cmbColHeaderRows.Text
        Me.cmbRowLabelCols.SelectedItem = Me.cmbRowLabelCols.Text
        ' Hiding rather than closing keeps the combo values readable by the caller.
        Hide()

    End Sub


    ''==============================================================================
    Private Sub btnRowLabelCols_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles btnRowLabelCols.MouseDown

        Dim lResponse As Integer

        If Me.cmbRowLabelCols.SelectedIndex > -1 Then
            lResponse = CInt(Me.cmbRowLabelCols.Text)
        Else
            lResponse = 0
        End If
        ' Same press-and-hold pattern as the column-header button, here for row-label columns.
        mRows.ShowRowLabels(gOrigSel, lResponse)

    End Sub


    ''==============================================================================
    Private Sub btnRowLabelCols_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles btnRowLabelCols.MouseUp

        mRows.ShowRowLabels(gOrigSel, 0)

    End Sub


    ''=============================================================================
    Private Sub fConfirmHeaders_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated

        Text = "Confirm Labels & Headers"

    End Sub


    '=============================================================================
    Private Sub fConfirmHeaders_FormClosing(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        ' Appearance is saved on every closing attempt, before the close reason is checked.
        mControls2.SaveControlAppearance(Me)

        Static lActivated As Boolean

        '  Hide rather than close button
        If eventArgs.CloseReason = CloseReason.UserClosing Then
            ' Only user closes are cancelled; other close reasons let the form close normally.
            eventArgs.Cancel = True
            Me.Hide()
            lActivated = False
        End If

    End Sub


End Class
