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

    Public LinkItems As DMVBLibB.iCollection
    Private gSrcFiles As DMVBLibB.iSrcFiles
    Public HndlEvents As Boolean
    Private gStartTimeCaption As String
    Private gDMSOpenTempFileNames As Microsoft.VisualBasic.Collection
    Dim IDColumn As System.Windows.Forms.ColumnHeader
    Private Const gcMinimumFormHeight As Integer = 3870
    Private Const gcMinimumFormWidth As Integer = 11865
    Private Const formName As String = "PowerPointLinkedItemsWizard"
    Private bufferedItemSelection As BufferedEventFirer
    Private ReadOnly linkedToolTip As New ToolTip()

    ''' <summary>
    ''' parameters(0), when given, is the collection of linked items the wizard lists.
    ''' </summary>
    Public Function Init(parameters As Object()) As Boolean Implements IInitializable.Init
        If parameters IsNot Nothing AndAlso parameters.Length > 0 Then LinkItems = TryCast(parameters(0), DMVBLibB.iCollection)
        Return True
    End Function

    ' LIW action id name used for usage logging
    Private Const LiwActionIdName As String = "LIW"

    Private Structure SelectionStateInfo
        Public IsAnyItemSelected As Boolean
        Public IsAnyItemListed As Boolean
        Public IsAnyLinkDocumentSelected As Boolean
        Public IsMultipleDocumentSelected As Boolean
    End Structure

    Private Function IsLinkedItemSelected(vLinkItem As cLinkItem) As Boolean
        Try
            Dim IsSelected As Boolean
            ' The result depends on InvokeInHostContext having run the lambda before it returns;
            ' otherwise False is returned.
            Me.InvokeInHostContext(Sub() IsSelected = vLinkItem.IsSelected())
            Return IsSelected
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError(Err.Description)
            ' A failed check counts as not selected.
            Return False
        End Try
    End Function

    Private Function GetShapesObject() As Object
        Try
            '' Getting the collection of The shapes into Shps.
            Dim Shps As Object
            ' Callers get Nothing when the host call fails and must check for it.
            Me.InvokeInHostContext(Sub() Shps = Me.UpdateItemsAndGenerateUpdatedList())
            Return Shps
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError(Err.Description)
            Return Nothing
        End Try
    End Function


    Private Sub UpdateLinkInfo(ByVal vLinkItems As DMVBLibB.iCollection)
        Try
            Me.InvokeInHostContext(Sub() Call UpdateLinkInfoImpl(vLinkItems))
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub


    Private Function UpdateLinkItemsAndList(ByVal vLinkItems As DMVBLibB.iCollection, ByVal vIsFromLinkedItemsWizard As Boolean) As Boolean
        Try
            Dim IsUserUnloading As Boolean
            Me.InvokeInHostContext(Sub() mPPTDLL.UpdateLinkItems(vLinkItems, DBNull.Value, False, IsUserUnloading, False, Nothing, vIsFromLinkedItemsWizard))
            ' When the update reports the user is unloading, the form closes and the alt-path
            ' reset and list refresh are skipped.
            If IsUserUnloading Then
                ' The Flag is checked before any operation is done 
                QAbtnClose_Click(QAbtnClose, New System.EventArgs())
                Return False
            End If
            ResetAltPaths()
            UpdateList(False)
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError(ex)
        End Try
        ' True is also returned after a caught exception, so only False signals that the form was
        ' closed.
        Return True
    End Function


    Private Sub QAbtnEdit_Click(ByVal vEventSender As System.Object, ByVal vEventArgs As System.EventArgs) Handles QAbtnEdit.Click
        Try
            Dim LinkItems As DMVBLibB.iCollection
            LinkItems = SelLinkItems(False)

            ' Nothing and an empty selection are treated alike: the user gets a message and no
            ' usage is logged.
            If LinkItems Is Nothing OrElse LinkItems.Count() = 0 Then
                DMVBLibB.iScreen.DMMsgBox("", "Please select at least one item from the list.", MsgBoxStyle.OkOnly, mConst.dmPlainCaption())
                Exit Sub
            End If

            Call EvtaTra.Utilities.Logger.LogUsageAction(Utils.UsageActionUtils.CreatePowerPointUriInfoUsageAction(LinkItems.Cast(Of cLinkItem), "EditSourceLIW"))

            Dim hwnd As IntPtr
            ' The handle is read here, before switching context, and passed into the lambda as a
            ' plain value.
            hwnd = Me.Handle
            Me.InvokeInHostContext(Sub() Call InitializeAndShowPowerPointSourceForm(LinkItems, hwnd))

            UpdateList(False)
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Private Sub ViewSourceForLinkedItem(ByVal vLinkItems As DMVBLibB.iCollection)
        Try
            Me.InvokeInHostContext(Sub() Call ViewSourceForLinkedItemImpl(vLinkItems))
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub


    Private Sub UnlinkItemsAndReleaseExcel(ByVal vLinkItems As DMVBLibB.iCollection)
        Try
            Me.InvokeInHostContext(Sub() Call UnlinkItemsAndReleaseExcelImpl(vLinkItems))
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    'This event is triggered whenever a item is selected from the listbox
    Private Sub ItemSelectionChangedEvent(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            ' With HndlEvents False, selection changes are ignored, so the list can change without
            ' selecting shapes.
            If Not HndlEvents Then Exit Sub
            Dim vLinkItem = SelLinkItem()
            If vLinkItem Is Nothing Then Exit Sub

            Dim isPresent As Boolean
            InvokeInHostContext(Sub() isPresent = DoesLinkItemContainShapeAndSelectShape(vLinkItem))

            Me.Focus()

            ' When the shape was found and selected, the path label and button state are left as
            ' they were.
            If isPresent Then Exit Sub

            Dim vFullName As String
            vFullName = DMVBLibB.iString.MakeFullName(vLinkItem.SrcLM.FileName,
                                           vLinkItem.SrcLM.DisplayPath)

            'Bug 1997: added leading space to path
            lblFileFullName.Text = "  " + vFullName

            Call UpdateButtonState()
        Catch ex As Exception
            Call EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False both when the item has no shape and when selecting it throws.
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
        Try
            Dim linksToUpdateValue As String = ""

            ' Cases are tried in order, so a count equal to the list size always gives "All". With
            ' 1 of 1 listed the value is "All", not "Single". With 0 selected and a non-empty list
            ' it stays "".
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
            ' Nothing here matches the optional default of LogLiwAction, so logging still proceeds
            ' without properties.
            Return Nothing
        End Try
    End Function
End Class
End Namespace
