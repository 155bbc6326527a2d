' Window that asks for a name built from a first-name and a last-name combo box. Each button sets
' the public fields and closes the window, so the caller reads NameToUse and Cancelled afterwards.
' Yes joins the two texts, No gives an empty name, and Cancel sets only Cancelled.
Imports DMVBLibB
Imports EvtaTra.UIControls.VBCompatibleControls

Partial Public Class fNamedRange
    Inherits CompatibleWindow

    ''' <summary>
    ''' Set by Yes or No; Cancel leaves it as it was.
    ''' </summary>
    Public NameToUse As String
    Public Cancelled As Boolean

    Private gCulledDetailList As Object
    Private gStdTags As iStdTags
    Private gEvents As Boolean

    Private Sub MoreInfoLink_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        iScreen.DMMsgBox("", "The name is made of the first name and the last name, e.g. ""Sales"" and ""Total"" give ""Sales Total"". Remember keeps the choice for the next time.", MsgBoxStyle.Information, mConst.dmPlainCaption())
    End Sub

    ''' <summary>
    ''' The last names offered are those that go with the chosen first name.
    ''' </summary>
    Private Sub QAcmbLastName_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        ' With no list, the items already in the combo box stay.
        If gCulledDetailList Is Nothing Then Exit Sub
        ' The items are rebuilt on every focus, so edits made to them directly do not last.
        QAcmbLastName.Items.Clear()
        For Each vDetail In gCulledDetailList
            QAcmbLastName.Items.Add(CStr(vDetail))
        Next
    End Sub

    Private Sub QAbtnYes_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Trim removes the joining space when one part is empty, so "Sales" and "" give "Sales".
        NameToUse = Trim(QAcmbFirstName.Text & " " & QAcmbLastName.Text)
        Cancelled = False
        Close()
    End Sub

    ''' <summary>
    ''' No: the item goes on without a name.
    ''' </summary>
    Private Sub QAbtnNo_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        NameToUse = ""
        Cancelled = False
        Close()
    End Sub

    Private Sub QAbtnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' NameToUse is not reset here, so callers must check Cancelled before using it.
        Cancelled = True
        Close()
    End Sub
End Class
