Imports System.Windows
Imports EvtaTra.Extensions
Imports DMLinkLib_NET
Imports DMUtilities
Imports System.Runtime.InteropServices
Imports EvtaTra.Legacy.DMDMS_NET
Imports EvtaTra.Legacy.BrataRex_NET
Imports EvtaTra.UIControls.VBCompatibleControls
Imports System.Windows.Forms
Imports EvtaTra.Legacy
Imports ListView = System.Windows.Forms.ListView
Imports DMVBLibB
Imports DMCoiCom_NET
Imports EvtaTra.UIControls
Imports System.Linq

Partial Public Class fLinkedItems
	Inherits CompatibleWindow

#Region "Data"
    ''' <summary>
    ''' The collection is keyed by the text in column 0 of each list row.
    ''' </summary>
    Public LinkObjects As iCollection

    Private gSrcFiles As iSrcFiles

    Public HndlEvents As Boolean

    Private gStartTimeCaption As String
    Private IDColumn As ColumnHeader

    Private Structure SelectionStateInfo
        Dim IsAnyItemSelected As Boolean
        Dim IsAnyItemListed As Boolean
        Dim IsAnyLinkDocumentSelected As Boolean
        Dim IsMultipleDocumentSelected As Boolean
    End Structure

    ''' <summary>
    ''' This is the settings section for the last selected index; renaming it loses the saved
    ''' selections.
    ''' </summary>
    Private Const FormName As String = "WordLinkedItemsWizard"


    Private gDMSOpenTempFileNames As Collection

#End Region

#Region "Client Notifications"

    ''' <summary>
    ''' Does nothing; this dialog takes no action when merges finish.
    ''' </summary>
    Public Sub DMMergeComplete(ByVal vNumMerges As Integer)

    End Sub

    ''' <summary>
    ''' This function should return the main server form but since this a loaded
    ''' dialog we will just return Nothing
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetMainForm() As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' Notification that a match is complete
    ''' </summary>
    ''' <param name="vBufferID">Buffer ID</param>
    ''' <remarks></remarks>
    Public Sub NotifyMatchComplete(ByVal vBufferID As Integer)
    End Sub

    ''' <summary>
    ''' Notification that an MCD request is complete
    ''' </summary>
    ''' <param name="vBufferID">Buffer ID</param>
    ''' <remarks></remarks>
    Public Sub NotifyMCDComplete(ByVal vBufferID As Integer)
    End Sub
#End Region

#Region "Constructor"
    Public Sub New(ByVal vOwnerHandler As IntPtr, ByVal vLinkObjects As iCollection)
        MyBase.New(vOwnerHandler)
        InitializeComponent()
        Init(vLinkObjects)
    End Sub
#End Region

#Region "Life Cycle Events"
    Private Sub WindowLoaded()
        Dim vSelectedObjectIndex As Integer
        Dim vObject As cLinkObject
        Dim vItem As ListViewItem

        ' Set module globals
        gStartTimeCaption = GetLocalResourceString(4028)

        gSrcFiles = New iSrcFiles()

        IDColumn = New ColumnHeader
        IDColumn.Text = GetLocalResourceString(4853)

        ' Set up control arrays and initialize stuff

        ' Make the default column header the IDColun
        QAlstMain.Columns.RemoveAt(0)
        QAlstMain.Columns.Insert(0, IDColumn)
        'Initialize the column widths to 2" screen resolution
        Dim vColWidth As Integer = 2 * (Screen.PrimaryScreen.Bounds.Width / 10)
        Dim vColWidth1 As Integer
        Dim vColWidth2 As Integer

        vColWidth1 = vColWidth / 3
        QAlstMain.Columns(0).Width = vColWidth1 - 10

        vColWidth2 = 2 * vColWidth / 3
        QAlstMain.Columns(1).Width = vColWidth2 - 10
        ' LinkObjects must be set before the window loads, because Count is read here.
        If LinkObjects.Count > 0 Then
            Call LoadListView()

            ' Set current selected item
            vSelectedObjectIndex = GetSettingThisDoc(FormName, "LastSelectedIndex", "0")
            ' A saved index outside the current list is ignored, for example when fewer items are
            ' linked now than when it was saved.
            If vSelectedObjectIndex > -1 And _
               vSelectedObjectIndex < QAlstMain.Items.Count Then
                QAlstMain.Items(vSelectedObjectIndex).Selected = True
                vItem = QAlstMain.SelectedItems.Item(0)
                ' The key is the text of column 0; the path label is shown only when that key
                ' finds an object.
                vObject = LinkObjects.Item(vItem.SubItems(0).Text)
                Call ShowFileFullName(Not (vObject Is Nothing))
            End If
        Else
            ' With no items listed, the Update button is the only control whose state is set.
            QAbtnUpdate.IsEnabled = UpdatingEnabled
        End If

        ' Turn on event handling
        HndlEvents = True
    End Sub

    Private Sub fLinkedItemsUnload(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs)
        ' Save last selected item index 
        Call SaveSetting(FormName, "LastSelectedIndex", CStr(SelectedObjectIndex))

        '** If we are the owner of the link objects then release them
        '** (although we're so nice we know how to share properly)
        '** (sigh)
        If gCurrentForm Is Me Then
            gCurrentForm = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Location in the window should be remembered between uses of this window.
    ''' </summary>

    Protected Overrides ReadOnly Property RestoreLocation As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

#Region "Event Handers"

    ''' <summary>
    ''' The path is shown only when exactly one item is selected; no selection or several selections
    ''' clear it.
    ''' </summary>
    Private Sub QAlstMain_SelectedIndexChanged(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs)
        '** Show selected object path
        If QAlstMain.SelectedItems.Count > 0 Then
            If QAlstMain.SelectedItems.Count > 1 Then
                ' Clear the label
                ShowFileFullName(False)
            Else
                If QAlstMain.SelectedItems.Count = 1 Then
                    ' Display the path
                    ShowFileFullName(True)
                End If
            End If
        Else
            ' Clear the label
            ShowFileFullName(False)
        End If
    End Sub

    Private Sub QAbtnHelp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Call HelpContext(Me, "Editing_the_Linked_Items")
    End Sub

    Private Sub QAbtnClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Me.Close()
    End Sub

    Private Sub QAbtnSelectAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Call SelectAllItems()
    End Sub

	Private Sub QAbtnLoad_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
		Call LoadSelectedDocuments()
	End Sub

    Private Sub QAbtnEdit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Call EditSelectedLinkDocuments()
    End Sub

    Private Sub QAbtnView_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Call ViewSelectedObjects()
    End Sub

    Private Sub QAbtnUpdate_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Call UpdateSelectedItems()
    End Sub

	Private Sub QAbtnUnlink_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
		Call UnlinkSelectedObjects()
	End Sub

	Private Sub QAbtnAutoFit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
		Call AutoFitSelectedObjects()
	End Sub

    Private Sub ViewSelectedObjects()
        Dim vItem As ListViewItem
        ' Each selected item opens its own message box, one after another.
        For Each vItem In QAlstMain.SelectedItems
            If Not vItem Is Nothing Then
                ' Display shape information if row selector is clicked
                DisplayObjectInfo(LinkObjects.Item(vItem.SubItems(0).Text))
            End If
        Next vItem
    End Sub

    Private Sub UpdateChangeSelectionStatus()
        SelectionStatusChanged(SelectionInfo)
    End Sub

    Private Sub DisplayObjectInfo(ByVal vObject As cLinkObject)
        MsgBox(GetFileFullNameToEdit(vObject))
    End Sub

    Private Sub SelectAllItems()
        ' The current selection is cleared before the select-all handler runs.
        QAlstMain.SelectedItems.Clear()
        ' 1 = Select all items
        Call HandleQAcmbLinksSelected(1)
    End Sub
#End Region

End Class
