' A PowerPoint presentation's shapes are shown in this form, which hooks its combo boxes, list and
' buttons to change and click handlers when constructed and turns two-column string tables into
' list view rows.
Imports DMPPTLib_NET.clsShapes

Namespace DMPresLinkPPT
Public Class fManageNames : Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleForm

    Public Pres As Microsoft.Office.Interop.PowerPoint.Presentation
    Public HndlEvents As Boolean
    Public Cancelled As Boolean
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' This is set after InitializeComponent so the designer's caption cannot overwrite it.
        Me.Text = "Shapes in Presentation"
        ' Add any initialization after the InitializeComponent() call.

        AddHandler QAcmbDetails.SelectedIndexChanged, AddressOf QAcmbDetails_Change
        AddHandler QAcmbPrimary.SelectedValueChanged, AddressOf QAcmbPrimary_Change
        AddHandler QAlstMain.SelectedIndexChanged, AddressOf QAlstMain_Change
        AddHandler QAbtnEdit.Click, AddressOf QAbtnEdit_Click
        AddHandler QAbtnOK.Click, AddressOf QAbtnOK_Click
        AddHandler QAbtnCancel.Click, AddressOf QAbtnCancel_Click
    End Sub
    ''' <summary>
    ''' These have no declared type, so each is held as Object.
    ''' </summary>
    Private gLMVar, gUniquePrimaries, gUniqueDetails
    Private gDirty As Boolean
    Private Function GetListViewItems(ByVal data As String(,)) As ListViewItem()
        Dim items As New List(Of ListViewItem)()

        ' Each row i gives one item with column 0 as its text and column 1 as its subitem, so a
        ' 3x2 array yields three items; an array with no rows yields an empty array.
        For i As Integer = 0 To data.GetUpperBound(0)
            Dim item As New ListViewItem(data(i, 0))
            item.SubItems.Add(data(i, 1))
            items.Add(item)
        Next

        Return items.ToArray()
    End Function

End Class
End Namespace
