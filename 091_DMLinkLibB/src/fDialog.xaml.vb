' Asks what an export should do with an occupied target cell: replace it, append with an operator,
' or create a context link. The choice stays in the public fields gResult and gOperator for the
' caller to read after the window closes, and DialogResult tells OK from Cancel. Radio-button
' handlers keep the controls consistent, and the Always box, on OK, persists the choice through
' mDom's basic settings.
Imports DMUtilities
Partial Public Class fDialog
    Inherits BelreVo.Platform.Presentation.ConfirmationDialogWindow

    Public gResult As iLinkLibPublic.dmTransferOptions
    Public gOperator As String
    ''' <summary>
    ''' Stored as text holding the integer value of a dmTransferOptions member; "3" is returned when
    ''' nothing has been stored.
    ''' </summary>
    Public Property ExportToOccupiedCellOption() As String
        Get
            Return mDom.GetBasicSetting("ExportToOccupiedCellOption", CStr(3))
        End Get
        Set(ByVal value As String)
            mDom.SetBasicSetting("ExportToOccupiedCellOption", value)

        End Set
    End Property
    Public Property ReplaceTargetOnExport() As String
        Get
            Return mDom.GetBasicSetting("ReplaceTargetOnExport", "False")
        End Get
        Set(ByVal value As String)
            mDom.SetBasicSetting("ReplaceTargetOnExport", value)
        End Set
    End Property

    Private Sub DisableAlways()
        QAchkboxAlways.IsChecked = False
        QAchkboxAlways.IsEnabled = False
    End Sub
    Private Sub EnableAlways()
        QAchkboxAlways.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Keeps the option chosen (and the operator to append with); with "Always" the replacing is
    ''' remembered, so the export stops asking.
    ''' </summary>
    Private Sub QAbtnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' If none of the three buttons is checked, gResult keeps its previous value.
        If QArbtnReplace.IsChecked Then
            gResult = iLinkLibPublic.dmTransferOptions.Replace
        ElseIf QArbtnAppend.IsChecked Then
            gResult = iLinkLibPublic.dmTransferOptions.Append
            gOperator = CStr(QAcmbOperator.SelectedItem)
        ElseIf QArbtnContext.IsChecked Then
            gResult = iLinkLibPublic.dmTransferOptions.CreateContextLink
        End If
        If QAchkboxAlways.IsChecked Then
            ReplaceTargetOnExport = "True"
            ' Saves the enum as its integer in text form, so it reads back through
            ' ExportToOccupiedCellOption.
            ExportToOccupiedCellOption = CStr(CInt(gResult))
        End If
        ' Setting DialogResult closes a window shown with ShowDialog.
        DialogResult = True
    End Sub

    Private Sub QAbtnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        gResult = iLinkLibPublic.dmTransferOptions.None
        DialogResult = False
    End Sub

    ''' <summary>
    ''' Only replacing can be done always; the operator is chosen for appending.
    ''' </summary>
    Private Sub QArbtnContext_Changed(sender As Object, e As System.Windows.RoutedEventArgs)
        ' DisableAlways also unchecks the box, so a tick made while Replace was selected does not
        ' carry over.
        DisableAlways()
        QAcmbOperator.IsEnabled = False
    End Sub

    Private Sub QArbtnReplace_Checked(sender As Object, e As System.Windows.RoutedEventArgs)
        EnableAlways()
        QAcmbOperator.IsEnabled = False
    End Sub

    Private Sub QArbtnAppend_Checked(sender As Object, e As System.Windows.RoutedEventArgs)
        DisableAlways()
        QAcmbOperator.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Picking an operator also checks Append, whose handler then enables the list and turns Always
    ''' off.
    ''' </summary>
    Private Sub QAcmbOperator_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        gOperator = CStr(QAcmbOperator.SelectedItem)
        QArbtnAppend.IsChecked = True
    End Sub

    ''' <summary>Asks what to do with cells that hold vContents; vChooseOperator offers appending with an operator.</summary>
    Public Sub New(vContents As String, vChooseOperator As Boolean)
        InitializeComponent()
        lblMessage.Text = vContents
        ' Without vChooseOperator the user cannot click Append.
        QArbtnAppend.IsEnabled = vChooseOperator
    End Sub
End Class
