Imports System.Windows.Forms
Imports DMVBLibB
Imports EvtaTra.UIControls.VBCompatibleControls

''' <summary>
''' The Linked Items Wizard's list and buttons over the linking engine (mLinkedItemsWizard): a row
''' per linked item of the document, the buttons acting on the rows selected.
''' </summary>
Partial Public Class fLinkedItems

    ''' <summary>The wizard that is open; Nothing when none is.</summary>
    Private Shared gCurrentForm As fLinkedItems

    ''' <summary>
    ''' Must run before LoadListView: rows are built from LinkObjects. SelectedObjects and
    ''' ShowFileFullName look items up by each row's first column text, so KeyedLinkObjects' keys
    ''' must match that column as ListRow writes it. gCurrentForm is set here, making this form the
    ''' open wizard.
    ''' </summary>
    Private Sub Init(ByVal vLinkObjects As iCollection)
        LinkObjects = mLinkedItemsWizard.KeyedLinkObjects(vLinkObjects)
        gCurrentForm = Me
        AddHandler Closed, AddressOf fLinkedItemsUnload
        AddHandler QAlstMain.SelectedIndexChanged, AddressOf ItemSelectionChanged
        ' The saved window position is applied only when RestoreLocation is set.
        If RestoreLocation Then InitTrackedWindow(New TrackedPosition(mDOM.oDMVBLib.iProduct, FormName))
    End Sub

    Private Sub ItemSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        UpdateChangeSelectionStatus()
    End Sub

    Private Sub LoadListView()
        QAlstMain.Items.Clear()
        For Each lObject As cLinkObject In LinkObjects
            ' Each row's first subitem is the key that SelectedObjects uses to find the row's item
            ' again.
            QAlstMain.Items.Add(New ListViewItem(mLinkedItemsWizard.ListRow(lObject)))
        Next
        lblStartTime.Content = gStartTimeCaption & CStr(Now)
        ' Clearing the list drops the selection, so the button states are refreshed after every
        ' reload.
        UpdateChangeSelectionStatus()
    End Sub

    Private Sub ListColumnClick(ByVal sender As Object, ByVal e As ColumnClickEventArgs)
        ' Each click sorts ascending by that column's text, with no reversal on a second click.
        ' The comparison is culture-aware text, so "10" sorts before "9".
        QAlstMain.ListViewItemSorter = Comparer(Of Object).Create(Function(a, b) String.Compare(CType(a, ListViewItem).SubItems(e.Column).Text, CType(b, ListViewItem).SubItems(e.Column).Text))
    End Sub

    Private Function SelectedObjects() As iCollection
        Dim lItems As New iCollection
        For Each lItem As ListViewItem In QAlstMain.SelectedItems
            lItems.Add(LinkObjects.Item(lItem.SubItems(0).Text))
        Next
        Return lItems
    End Function

    Private ReadOnly Property SelectedObjectIndex As Integer
        Get
            ' This is the first selected index in list order, or -1 when no row is selected.
            Return If(QAlstMain.SelectedIndices.Count > 0, QAlstMain.SelectedIndices(0), -1)
        End Get
    End Property

    Private ReadOnly Property UpdatingEnabled As Boolean
        Get
            Return SelectionInfo.IsAnyItemSelected
        End Get
    End Property

    Private ReadOnly Property SelectionInfo As SelectionStateInfo
        Get
            Dim lInfo As SelectionStateInfo
            ' This counts distinct source file names across the selected items. Two items from one
            ' workbook count once, which is what lets Edit stay enabled for them.
            Dim lFiles = SelectedObjects().Cast(Of cLinkObject).Select(AddressOf GetFileFullNameToEdit).Distinct().Count()
            lInfo.IsAnyItemListed = QAlstMain.Items.Count > 0
            lInfo.IsAnyItemSelected = QAlstMain.SelectedItems.Count > 0
            lInfo.IsAnyLinkDocumentSelected = lFiles > 0
            lInfo.IsMultipleDocumentSelected = lFiles > 1
            Return lInfo
        End Get
    End Property

    Private Sub SelectionStatusChanged(ByVal vInfo As SelectionStateInfo)
        QAbtnSelectAll.IsEnabled = vInfo.IsAnyItemListed
        QAbtnUpdate.IsEnabled = vInfo.IsAnyItemSelected
        QAbtnUnlink.IsEnabled = vInfo.IsAnyItemSelected
        QAbtnView.IsEnabled = vInfo.IsAnyItemSelected
        QAbtnAutoFit.IsEnabled = vInfo.IsAnyItemSelected
        QAbtnLoad.IsEnabled = vInfo.IsAnyLinkDocumentSelected
        ' Edit needs exactly one distinct source file among the selected items.
        QAbtnEdit.IsEnabled = vInfo.IsAnyLinkDocumentSelected And Not vInfo.IsMultipleDocumentSelected
    End Sub

    Private Sub ShowFileFullName(ByVal vShow As Boolean)
        ' When vShow is True, at least one row must be selected, since the first selected row's
        ' key is read.
        lblFileFullName.Content = If(vShow, GetFileFullNameToEdit(LinkObjects.Item(QAlstMain.SelectedItems(0).SubItems(0).Text)), "")
    End Sub

    Private Function GetFileFullNameToEdit(ByVal vObject As cLinkObject) As String
        Return mLinkedItemsWizard.SourceFullName(vObject)
    End Function

    ''' <summary>
    ''' Setting Selected on each row raises SelectedIndexChanged, so the button states follow
    ''' through ItemSelectionChanged.
    ''' </summary>
    Private Sub HandleQAcmbLinksSelected(ByVal vIndex As Integer)
        ' 1 = all items
        If vIndex <> 1 Then Exit Sub
        For Each lItem As ListViewItem In QAlstMain.Items
            lItem.Selected = True
        Next
    End Sub

    Private Sub LoadSelectedDocuments()
        mLinkedItemsWizard.LoadSources(SelectedObjects())
    End Sub

    ''' <summary>The selected items' source (one file) in the Edit Source window.</summary>
    Private Sub EditSelectedLinkDocuments()
        ' The window is shown modeless, so this list is not reloaded when it closes.
        Dim lForm As New fEditSource(HWnd) With {.LinkObjects = SelectedObjects(), .SourceFiles = gSrcFiles}
        lForm.Show()
    End Sub

    Private Sub UpdateSelectedItems()
        ' Unlike unlinking, this leaves the list as it is.
        mDOM.oGlobal.UpdateLinks(SelectedObjects())
    End Sub

    Private Sub UnlinkSelectedObjects()
        mLinkedItemsWizard.UnlinkItems(SelectedObjects())
        ' The collection is rebuilt from the document's linked items, so unlinked rows drop out on
        ' reload.
        LinkObjects = mLinkedItemsWizard.KeyedLinkObjects(mDOM.oGlobal.LinkedItemsInDoc())
        LoadListView()
    End Sub

    ''' <summary>Each selected item's table, selected in Word, fitted by AutoFitTableStep2.</summary>
    Private Sub AutoFitSelectedObjects()
        For Each lObject As cLinkObject In SelectedObjects()
            If lObject.WordTable Is Nothing Then Continue For
            ' AutoFitTableStep2 takes no table, so the Word selection is how each table reaches
            ' it. The last table stays selected afterwards.
            lObject.WordTable.Table.Range.Select()
            mDOM.oGlobal.AutoFitTableStep2()
        Next
    End Sub

    Private Function GetSettingThisDoc(ByVal vSection As String, ByVal vKey As String, ByVal vDefault As String) As String
        ' The key joins section and key with a dot, e.g. "LIW" and "Cols" give "LIW.Cols".
        Return CStr(mPL.ReadSetting(vSection & "." & vKey, vDefault))
    End Function

    Private Sub SaveSetting(ByVal vSection As String, ByVal vKey As String, ByVal vValue As String)
        mPL.WriteSetting(vSection & "." & vKey, vValue)
    End Sub

    Private Sub HelpContext(ByVal vOwner As Object, ByVal vContext As String)
        OnlineAssistantConnector.LaunchOnlineHelp(mConst.dmWordOnlineHelpModule, mConst.dmWordOnlineHelpTopicLIW)
    End Sub

End Class
