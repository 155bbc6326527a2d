' Runs a wizard window that lists the linked items found on a PowerPoint presentation's shapes and
' lets the user update, view, edit or unlink them. Items come from Init, or are gathered from the
' tagged shapes of every slide when the window is shown, and UpdateList turns them into list rows
' whose Tag holds each item. Button handlers read the selection back through SelLinkItems and pass
' it to wrappers that run the work through InvokeInHostContext and log any exception instead of
' raising it. HndlEvents is cleared while rows are rebuilt or all selected, so the selection
' handler ignores those changes. gSrcFiles collects the opened sources and is handed to
' CloseSources on close and after an update or unlink.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports BelreVo.Office.Productivity.Core
Imports BelreVo.Utilities.Atlas
Imports EvtaTra.Utilities
Imports mshtml
Imports Microsoft.Office.Interop
Imports System.ComponentModel
Imports BrataRex
Imports System.Collections.Generic

Namespace DMPresLinkPPT
Partial Friend Class fLinkedItems
    Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleForm
    Implements IInitializable

    ''' <summary>
    ''' The items the list shows; replaced wholesale on load, unlink and first show, and read by
    ''' UpdateList.
    ''' </summary>
    Public LinkItems As DMVBLibB.iCollection
    ''' <summary>
    ''' Shared source set passed to LocateSource, EditSource and CloseSources; created on show and
    ''' recreated by ResetAltPaths.
    ''' </summary>
    Private gSrcFiles As DMVBLibB.iSrcFiles
    ''' <summary>
    ''' While False, ItemSelectionChangedEvent returns at once; UpdateList and Select All clear it
    ''' around their own selection changes.
    ''' </summary>
    Public HndlEvents As Boolean
    ''' <summary>
    ''' Keeps the designer caption so the date is appended to it rather than to an earlier date.
    ''' </summary>
    Private gStartTimeCaption As String
    Private gDMSOpenTempFileNames As Microsoft.VisualBasic.Collection
    Dim IDColumn As System.Windows.Forms.ColumnHeader
    ''' <summary>
    ''' Twips; the Resize handler divides by 15, giving a floor of 258 pixels.
    ''' </summary>
    Private Const gcMinimumFormHeight As Integer = 3870
    ''' <summary>
    ''' Twips; 11865 \ 15 gives a floor of 791 pixels.
    ''' </summary>
    Private Const gcMinimumFormWidth As Integer = 11865
    Private Const formName As String = "PowerPointLinkedItemsWizard"
    Private bufferedItemSelection As BufferedEventFirer
    Private ReadOnly linkedToolTip As New ToolTip()

    ''' <summary>
    ''' parameters(0), when given, is the collection of linked items the wizard lists.
    ''' </summary>
    Public Function Init(parameters As Object()) As Boolean Implements IInitializable.Init
        ' A first parameter that is not an iCollection leaves LinkItems Nothing, so the Shown
        ' handler gathers the items from the shapes instead.
        If parameters IsNot Nothing AndAlso parameters.Length > 0 Then LinkItems = TryCast(parameters(0), DMVBLibB.iCollection)
        Return True
    End Function

    ' LIW action id name used for usage logging
    Private Const LiwActionIdName As String = "LIW"

    ''' <summary>
    ''' Built by UpdateButtonState to decide which buttons are enabled from the current rows and
    ''' selection.
    ''' </summary>
    Private Structure SelectionStateInfo
        Public IsAnyItemSelected As Boolean
        Public IsAnyItemListed As Boolean
        Public IsAnyLinkDocumentSelected As Boolean
        Public IsMultipleDocumentSelected As Boolean
    End Structure

    ''' <summary>
    ''' Asks the item in the host context; any error is logged and counted as not selected.
    ''' </summary>
    Private Function IsLinkedItemSelected(vLinkItem As cLinkItem) As Boolean
        Try
            Dim IsSelected As Boolean
            Me.InvokeInHostContext(Sub() IsSelected = vLinkItem.IsSelected())
            Return IsSelected
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError(Err.Description)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Collects the presentation's linked items in the host context; on error it returns Nothing,
    ''' which callers cast to an empty LinkItems and so list no rows.
    ''' </summary>
    Private Function GetShapesObject() As Object
        Try
            '' Getting the collection of The shapes into Shps.
            Dim Shps As Object
            Me.InvokeInHostContext(Sub() Shps = Me.UpdateItemsAndGenerateUpdatedList())
            Return Shps
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError(Err.Description)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Reloads items that still carry a source tag, in the host context, logging any failure.
    ''' </summary>
    Private Sub UpdateLinkInfo(ByVal vLinkItems As DMVBLibB.iCollection)
        Try
            Me.InvokeInHostContext(Sub() Call UpdateLinkInfoImpl(vLinkItems))
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Returns False only when the update reports that the user is unloading, after closing the
    ''' wizard; otherwise True, even if an exception was logged.
    ''' </summary>
    Private Function UpdateLinkItemsAndList(ByVal vLinkItems As DMVBLibB.iCollection, ByVal vIsFromLinkedItemsWizard As Boolean) As Boolean
        Try
            Dim IsUserUnloading As Boolean
            ' IsUserUnloading is captured by the lambda so its value after the call can be checked
            ' here.
            Me.InvokeInHostContext(Sub() mPPTDLL.UpdateLinkItems(vLinkItems, DBNull.Value, False, IsUserUnloading, False, Nothing, vIsFromLinkedItemsWizard))
            If IsUserUnloading Then
                ' The Flag is checked before any operation is done 
                QAbtnClose_Click(QAbtnClose, New System.EventArgs())
                Return False
            End If
            ' Closing and forgetting the sources the update used means the next view or edit
            ' starts with an empty source set.
            ResetAltPaths()
            UpdateList(False)
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError(ex)
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Opens the modal EditSource window on the selected items, then refreshes the rows.
    ''' </summary>
    Private Sub QAbtnEdit_Click(ByVal vEventSender As System.Object, ByVal vEventArgs As System.EventArgs) Handles QAbtnEdit.Click
        Try
            ' This local shadows the LinkItems field, so the selection never replaces the listed
            ' items.
            Dim LinkItems As DMVBLibB.iCollection
            LinkItems = SelLinkItems(False)

            If LinkItems Is Nothing OrElse LinkItems.Count() = 0 Then
                DMVBLibB.iScreen.DMMsgBox("", "Please select at least one item from the list.", MsgBoxStyle.OkOnly, mConst.dmPlainCaption())
                Exit Sub
            End If

            Call EvtaTra.Utilities.Logger.LogUsageAction(Utils.UsageActionUtils.CreatePowerPointUriInfoUsageAction(LinkItems.Cast(Of cLinkItem), "EditSourceLIW"))

            ' The handle is read here, outside the host-context call, and passed in as the owner
            ' of the EditSource window.
            Dim hwnd As IntPtr
            hwnd = Me.Handle
            Me.InvokeInHostContext(Sub() Call InitializeAndShowPowerPointSourceForm(LinkItems, hwnd))

            ' Runs after ShowDialog returns, so the rows reflect any changes made in the editor.
            UpdateList(False)
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps ViewSourceForLinkedItemImpl in the host context and logs any failure.
    ''' </summary>
    Private Sub ViewSourceForLinkedItem(ByVal vLinkItems As DMVBLibB.iCollection)
        Try
            Me.InvokeInHostContext(Sub() Call ViewSourceForLinkedItemImpl(vLinkItems))
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Wraps the unlink in the host context; the caller reloads LinkItems afterwards.
    ''' </summary>
    Private Sub UnlinkItemsAndReleaseExcel(ByVal vLinkItems As DMVBLibB.iCollection)
        Try
            Me.InvokeInHostContext(Sub() Call UnlinkItemsAndReleaseExcelImpl(vLinkItems))
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    'This event is triggered whenever a item is selected from the listbox
    Private Sub ItemSelectionChangedEvent(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Only the first selected row is considered, even when several are selected.
        Try
            If Not HndlEvents Then Exit Sub
            Dim vLinkItem = SelLinkItem()
            If vLinkItem Is Nothing Then Exit Sub

            Dim isPresent As Boolean
            ' When the item has a shape, that shape is selected in the presentation and the
            ' handler stops, leaving the path label and buttons as they were.
            InvokeInHostContext(Sub() isPresent = DoesLinkItemContainShapeAndSelectShape(vLinkItem))

            ' Takes focus back from the presentation after the shape was selected.
            Me.Focus()

            If isPresent Then Exit Sub

            Dim vFullName As String
            vFullName = DMVBLibB.iString.MakeFullName(vLinkItem.SrcLM.FileName,
                                           vLinkItem.SrcLM.DisplayPath)

            'Bug 1997: added leading space to path
            lblFileFullName.Text = "  " + vFullName

            ' Reached only for items without a shape.
            Call UpdateButtonState()
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when the item has no shape or the selection fails, since the function's
    ''' default value is returned.
    ''' </summary>
    Private Function DoesLinkItemContainShapeAndSelectShape(vLinkItem As cLinkItem) As Boolean
        Try
            If vLinkItem.Shape IsNot Nothing Then
                Call vLinkItem.SelectIt()
                Return True
            End If
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Function

    'Helper sub to log LIW usage actions
    Private Sub LogLiwAction(localActionId As String, Optional usageProperties As Dictionary(Of String, String) = Nothing)
        ' Failures are logged here so a usage-logging problem never interrupts the button action.
        Try
            ' For example, "Update" becomes "RalroMexPowerPoint.UpdateLIW". A logging failure is
            ' only recorded and never reaches the caller.
            Call EvtaTra.Utilities.Logger.LogActionIdAsUsage($"RalroMexPowerPoint.{localActionId}{LiwActionIdName}", usageProperties)
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError("Failed to log LIW usage for " + localActionId, ex)
        End Try
    End Sub

    'Helper to build usage props for UpdateShape action
    Private Function BuildUpdateShapeUsageProperties(linkItemsCount As Integer) As Dictionary(Of String, String)
        ' Case order matters: the first case compares with the row count, so selecting every row
        ' reports "All" even when there are only one or zero rows. With 5 rows, 2 selected gives
        ' "Multiple" and 1 gives "Single"; a count matching no case leaves the value empty.
        Try
            Dim linksToUpdateValue As String = ""

            Select Case linkItemsCount
                'All selected (Note: we want this to still work e.g 0 or 1 list items left)
                Case QAlstMain.Items.Count()
                    linksToUpdateValue = "All"
                'More than 1 items selected
                Case Is > 1
                    linksToUpdateValue = "Multiple"
                'Single link selected
                Case 1
                    linksToUpdateValue = "Single"
            End Select

            Return New Dictionary(Of String, String) From {
                {"LinksToUpdate", linksToUpdateValue}
            }
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError("Failed to build usage properties for UpdateShape", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Shown fires once, so the selection handler is attached once, and selections before this
    ''' point raise nothing here.
    ''' </summary>
    Private Sub fLinkedItems_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Try
            gSrcFiles = New DMVBLibB.iSrcFiles()
            gStartTimeCaption = lblStartTime.Text
            ' For example, a caption of "Started: " shows as "Started: " followed by today's date
            ' in month/day/year form.
            lblStartTime.Text = gStartTimeCaption & Now.ToString("MM/dd/yyyy")
            If LinkItems Is Nothing Then LinkItems = TryCast(GetShapesObject(), DMVBLibB.iCollection)
            AddHandler QAlstMain.SelectedIndexChanged, AddressOf ItemSelectionChangedEvent
            UpdateList(False)
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Private Sub fLinkedItems_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' The minimums are in twips (15 to a pixel).
        If WindowState = System.Windows.Forms.FormWindowState.Minimized Then Exit Sub
        If Height < gcMinimumFormHeight \ 15 Then Height = gcMinimumFormHeight \ 15
        If Width < gcMinimumFormWidth \ 15 Then Width = gcMinimumFormWidth \ 15
    End Sub

    Private Sub QAbtnHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles QAbtnHelp.Click
        DMVBLibB.OnlineAssistantConnector.LaunchOnlineHelp(mConst.dmPPTOnlineHelpModule, mConst.dmPPTOnlineHelpTopicLIW)
    End Sub

    Private Sub QAbtnLoad_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles QAbtnLoad.Click
        ' Discards whatever Init supplied and rereads every slide.
        LinkItems = TryCast(GetShapesObject(), DMVBLibB.iCollection)
        UpdateList(False)
    End Sub

    Private Sub QAbtnUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles QAbtnUpdate.Click
        Dim items = SelLinkItems(False)
        ' SelLinkItems never returns Nothing, so Count is safe here.
        If items.Count() = 0 Then
            DMVBLibB.iScreen.DMMsgBox("", "Please select at least one item from the list.", MsgBoxStyle.OkOnly, mConst.dmPlainCaption())
            Exit Sub
        End If
        Call LogLiwAction("Update", BuildUpdateShapeUsageProperties(items.Count()))
        ' True marks the update as coming from this wizard; the return value is not used here.
        UpdateLinkItemsAndList(items, True)
    End Sub

    Private Sub QAbtnView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles QAbtnView.Click
        ViewSourceForLinkedItem(SelLinkItems(False))
    End Sub

    Private Sub QAbtnUnlink_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles QAbtnUnlink.Click
        ' After the tag is removed, reloading drops the shape from the list unless it still has a
        ' text-links tag.
        UnlinkItemsAndReleaseExcel(SelLinkItems(False))
        LinkItems = TryCast(GetShapesObject(), DMVBLibB.iCollection)
        UpdateList(False)
    End Sub

    Private Sub QAbtnSelectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles QAbtnSelectAll.Click
        ' Stops each row's selection from running the selection handler, which would select shapes
        ' one by one.
        HndlEvents = False
        For Each listItem As System.Windows.Forms.ListViewItem In QAlstMain.Items
            listItem.Selected = True
        Next
        HndlEvents = True
        UpdateButtonState()
    End Sub

    Private Sub QAbtnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles QAbtnClose.Click
        ' Closes the sources gathered so far before the form goes away.
        mPPTDLL.CloseSources(gSrcFiles)
        Me.Close()
    End Sub

    ''' <summary>
    ''' The linked items of the active presentation's shapes, slide by slide.
    ''' </summary>
    Private Function UpdateItemsAndGenerateUpdatedList() As DMVBLibB.iCollection
        ' A shape is skipped unless it has a source tag or a text-links tag; the others may
        ' contribute several items each, in slide then shape order. Must run in the host context,
        ' as GetShapesObject does.
        Dim items As New DMVBLibB.iCollection()
        For Each slide As PowerPoint.Slide In mDOM.HostApp.ActivePresentation.Slides
            For Each shape As PowerPoint.Shape In slide.Shapes
                If String.IsNullOrEmpty(shape.Tags(mConst.dmTagPPTSource)) AndAlso String.IsNullOrEmpty(shape.Tags("DMTextLinks")) Then Continue For
                For Each item In DirectCast(mStart.NewGlobal().GetLinkedItems(shape), IEnumerable)
                    items.Add(item)
                Next
            Next
        Next
        Return items
    End Function

    ''' <summary>
    ''' Lists LinkItems, each row holding its item: the shape, the source file and the address.
    ''' </summary>
    Private Sub UpdateList(ByVal vKeepSelection As Boolean)
        ' Suppresses the selection handler while rows are cleared and reselected.
        HndlEvents = False
        ' The three untitled columns, with widths 160, 460 and 200, are created only on the first
        ' call; later calls just refill the rows.
        If QAlstMain.Columns.Count = 0 Then
            QAlstMain.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
            IDColumn = QAlstMain.Columns.Add("", 160)
            QAlstMain.Columns.Add("", 460)
            QAlstMain.Columns.Add("", 200)
        End If
        ' Kept items are matched with the items' Equals, so the selection carries over only for
        ' items that compare equal to the relisted ones.
        Dim selected = If(vKeepSelection, SelLinkItems(False).Cast(Of Object).ToList(), New List(Of Object)())
        QAlstMain.Items.Clear()
        If LinkItems IsNot Nothing Then
            For Each item As cLinkItem In LinkItems
                Dim listItem = QAlstMain.Items.Add(If(item.Shape Is Nothing, "", item.Shape.Name))
                listItem.SubItems.Add(DMVBLibB.iString.MakeFullName(item.SrcLM.FileName, item.SrcLM.DisplayPath))
                listItem.SubItems.Add(item.SrcLM.AddrActual)
                listItem.Tag = item
                listItem.Selected = selected.Contains(item)
            Next
        End If
        HndlEvents = True
        UpdateButtonState()
    End Sub

    ''' <summary>
    ''' vAll True returns every row's item; False returns only the selected ones. The result is in
    ''' row order and is an empty collection, not Nothing, when nothing matches.
    ''' </summary>
    Private Function SelLinkItems(ByVal vAll As Boolean) As DMVBLibB.iCollection
        Dim items As New DMVBLibB.iCollection()
        For Each listItem As System.Windows.Forms.ListViewItem In QAlstMain.Items
            If vAll OrElse listItem.Selected Then items.Add(listItem.Tag)
        Next
        Return items
    End Function

    ''' <summary>
    ''' Nothing when no row is selected or the Tag is not a cLinkItem.
    ''' </summary>
    Private Function SelLinkItem() As cLinkItem
        If QAlstMain.SelectedItems.Count = 0 Then Return Nothing
        Return TryCast(QAlstMain.SelectedItems(0).Tag, cLinkItem)
    End Function

    Private Sub UpdateButtonState()
        Dim state As SelectionStateInfo
        state.IsAnyItemListed = QAlstMain.Items.Count > 0
        state.IsAnyItemSelected = QAlstMain.SelectedItems.Count > 0
        ' Distinct source file names of the selected items; for example, two items from one
        ' workbook give one name, while items from two workbooks give two.
        Dim files = SelLinkItems(False).Cast(Of cLinkItem).Select(Function(i) i.SrcLM.FileName).Distinct().ToList()
        state.IsAnyLinkDocumentSelected = files.Any(Function(f) Not String.IsNullOrEmpty(f))
        state.IsMultipleDocumentSelected = files.Count > 1
        QAbtnSelectAll.Enabled = state.IsAnyItemListed
        QAbtnUpdate.Enabled = state.IsAnyItemSelected
        QAbtnUnlink.Enabled = state.IsAnyItemSelected
        QAbtnView.Enabled = state.IsAnyLinkDocumentSelected
        ' Edit needs one document: a selection spanning two distinct file names disables it, even
        ' if one of them is empty.
        QAbtnEdit.Enabled = state.IsAnyLinkDocumentSelected AndAlso Not state.IsMultipleDocumentSelected
    End Sub

    ''' <summary>
    ''' Opens each item's source where it stands, read only.
    ''' </summary>
    Private Sub ViewSourceForLinkedItemImpl(ByVal vLinkItems As DMVBLibB.iCollection)
        ' Each item is located with the shared gSrcFiles, which Close and ResetAltPaths later hand
        ' to CloseSources.
        For Each item As cLinkItem In vLinkItems
            mPPTDLL.LocateSource(False, gSrcFiles, item.SrcLM, True)
        Next
    End Sub

    ''' <summary>
    ''' The EditSource window on the items' source, owned by the wizard.
    ''' </summary>
    Private Sub InitializeAndShowPowerPointSourceForm(ByVal vLinkItems As DMVBLibB.iCollection, ByVal vOwner As IntPtr)
        ' vOwner is the wizard's window handle, so the dialog is modal over it; this returns only
        ' when the dialog closes.
        Dim form As New EditSource(vOwner)
        form.Init(vLinkItems, gSrcFiles)
        form.ShowDialog()
    End Sub

    ''' <summary>
    ''' Removes each shape's link tag, then closes the workbooks the wizard opened.
    ''' </summary>
    Private Sub UnlinkItemsAndReleaseExcelImpl(ByVal vLinkItems As DMVBLibB.iCollection)
        ' Only the source tag is deleted; a text-links tag on the same shape stays, and items
        ' without a shape are passed over.
        For Each item As cLinkItem In vLinkItems
            If item.Shape IsNot Nothing AndAlso Not String.IsNullOrEmpty(item.Shape.Tags(mConst.dmTagPPTSource)) Then item.Shape.Tags.Delete(mConst.dmTagPPTSource)
        Next
        ' Closes and drops the source set, so the unlinked items' sources are not kept open.
        ResetAltPaths()
    End Sub

    Private Sub UpdateLinkInfoImpl(ByVal vLinkItems As DMVBLibB.iCollection)
        For Each item As cLinkItem In vLinkItems
            ' Items whose shape is gone or no longer tagged are not reloaded.
            If item.Shape IsNot Nothing AndAlso Not String.IsNullOrEmpty(item.Shape.Tags(mConst.dmTagPPTSource)) Then item.Load(True)
        Next
    End Sub

    ''' <summary>
    ''' Closes the workbooks that locating opened and forgets the paths they were found at.
    ''' </summary>
    Private Sub ResetAltPaths()
        ' The old set is closed before being replaced; replacing it alone would lose track of what
        ' is still open.
        mPPTDLL.CloseSources(gSrcFiles)
        gSrcFiles = New DMVBLibB.iSrcFiles()
    End Sub
End Class
End Namespace
