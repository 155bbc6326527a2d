Imports DMVBLibB

''' <summary>
''' The linked table's properties: the skip rule of the tables in Word's selection (rows kept at the
''' top and bottom, rows kept where the source is blank), the first table's shown, OK giving it to all.
''' </summary>
Partial Public Class fTableProp

    Private Sub Init()
        gTables = mLinkedItemsWizard.SelectedTables()
        Dim lRule As cSkipRule = mWordLink.LoadSkipRule(mDOM.HostApp.ActiveDocument, gTables(1))
        For lRows As Integer = 0 To gTables(1).Rows.Count
            QAcmbRowsTop.Items.Add(lRows)
            QAcmbRowsBottom.Items.Add(lRows)
        Next
        QAcmbRowsTop.SelectedIndex = lRule.StetRowsAtTop
        QAcmbRowsBottom.SelectedIndex = lRule.StetRowsAtBottom
        QAchkboxStetBlankRows.IsChecked = lRule.StetBlankRows
    End Sub

    Private Sub SaveTableProps()
        mLinkedItemsWizard.SaveTableProps(gTables, QAcmbRowsTop.SelectedIndex, QAcmbRowsBottom.SelectedIndex, QAchkboxStetBlankRows.IsChecked = True)
    End Sub

End Class
