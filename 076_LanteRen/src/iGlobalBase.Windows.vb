Option Explicit On

''' <summary>
''' The add-in's windows over its linked items: the Linked Items Wizard (057's task pane sends
''' RalroMexWord.ShowWizard), the linked table's properties (RalroMexWord.TableProps) and the
''' source of the selection's linked items (RalroMexWord.EditSource).
''' </summary>
Partial Public Class iGlobalBase

    Public Overridable Sub ShowWizard()
        Dim lWizard As New fLinkedItems(mDOM.WordHWnd(), LinkedItemsInDoc())
        lWizard.Show()
    End Sub

    ''' <summary>The skip rule of the selected tables; nothing without one.</summary>
    Public Overridable Sub TableProps()
        If mDOM.HostApp.Selection.Tables.Count = 0 Then Exit Sub
        Dim lForm As New fTableProp(mDOM.WordHWnd())
        lForm.Show()
    End Sub

    ''' <summary>The source of the selection's linked items; nothing without one.</summary>
    Public Overridable Sub EditSource()
        Dim lItems As DMVBLibB.iCollection = LinkedItemsInSel()
        If lItems.Count() = 0 Then Exit Sub
        Dim lForm As New fEditSource(mDOM.WordHWnd()) With {.LinkObjects = lItems, .SourceFiles = New DMVBLibB.iSrcFiles()}
        lForm.Show()
    End Sub

End Class
