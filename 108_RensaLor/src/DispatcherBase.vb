' Exposes the add-in's commands to COM callers as one dual-interface class. Each method forwards
' to a product dispatcher read from the mDOM properties (FastTrackDispatcher, PresLinkDispatcher,
' XLinkDispatcher) or to the shared oDMXLLib and SettingsMgr. Most wrappers create an iDMState
' before the call and dispose it after, so the forwarded work runs inside that state; the
' switch-printer pair runs without one. Those properties return Nothing when a product can't be
' obtained. The PresLink wrappers then log the error inside their Try, while the XLink wrappers
' have no Try, so the exception reaches the caller. Every member is Overridable, so a derived
' class can replace a single command.
#If VBA7 Then
Imports Microsoft.Office.Interop.Excel
#End If


Imports System.Runtime.InteropServices
Imports DMUtilities
Imports DMUtilities.Utilities
Imports DMVBLibB

<ComVisible(True)> _
<ProgId("RensaLor.DispatcherBase")> _
<ClassInterfaceAttribute(ClassInterfaceType.AutoDual)> _
<Guid("05FC2CC1-D02F-4304-BDDA-BD743533CFDC")> _
Partial Public Class DispatcherBase

    Private gLoaded As Boolean

    ''' <summary>
    ''' The whole body is the UpdateIsAdmin call, so an override can add work before or after the
    ''' admin-state update.
    ''' </summary>
    Public Overridable Sub UpdateAdminMenus()
        UpdateIsAdmin()
    End Sub

#Region " FastTrack Dispatch "

    'only used by FastTrack to set color options in the toolbar and ribbon 
    Public Overridable Sub ToggleBlackFontsSetting()
        ' The state lives from here to Dispose below. If ToggleAutoColor throws, Dispose is not
        ' reached, and the same holds for every wrapper in this class built this way.
        Dim st As New iDMState
        oDMXLLib.BlackFontsSettings(False).ToggleAutoColor()
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyRowStyleToggle1()
        RunFastTrackMacro(TalviDex.FastTrackMacro.ApplyRowStyleToggle1)
    End Sub

    Public Overridable Sub ApplyColumnStyleToggle1()
        RunFastTrackMacro(TalviDex.FastTrackMacro.ApplyColumnStyleToggle1)
    End Sub

    Public Overridable Sub MergeAndRotate()
        RunFastTrackMacro(147)
    End Sub

    Public Overridable Sub UpdateColorSettingsExcelDynamicMenu()
        ' Used twice, as the name passed to HandlePopupUpdating and as the suffix of the setting
        ' key, so the two always agree.
        Const cDynamicMenuFunctionName As String = "UpdateColorSettingsExcelDynamicMenu"
        Dim st As New iDMState
        ' The initialisation, the popup handling and the setting write all run under the one state
        ' created above, in this order.
        oDMXLLib.BlackFontsSettings(False).InitializeBlackFonts(HostApp)

        HandlePopupUpdating(cDynamicMenuFunctionName, "FastTrack")

        Dim CustomMenuGroup As String

        ' The fragment is XML, so ">" inside supertip is written as &gt;. getPressedSetting and
        ' getColorSwatchSetting receive setting names such as "RalroMex.PPTBlackFont", not their
        ' values. The ActionID ends in the name of ToggleBlackFontsSetting above, so rename both
        ' together.
        CustomMenuGroup = vbLf & "    " & vbTab & "<toggleButton label=""Change font color on Import""" & vbLf & _
                "            screentip=""Changes the font color of exported Excel cells to the desired color.""" & vbLf & _
                "            supertip=""In order to modify color options please open PowerPoint and navigate to BelreVo &gt; Settings &gt; Presentation Linking and Formatting &gt; Import &gt; Colors.""" & vbLf & _
                "            getPressedSetting=""" & dmSettingFontColorOnImportChecked & """" & vbLf & _
                "            getColorSwatchSetting=""" & dmSettingPictureFontColorOnImportChecked & """ >" & vbLf & _
                "            <Actions>" & vbLf & _
                "                <Action ActionID=""RalroMexExcel.ToggleBlackFontsSetting"" />" & vbLf & _
                "            </Actions>" & vbLf & _
                "        </toggleButton>" & vbLf

        ' The key is dmSettingPrefix plus the function name, which gives
        ' "RalroMex.UpdateColorSettingsExcelDynamicMenu".
        SettingsMgr.SetSetting(dmSettingPrefix & cDynamicMenuFunctionName, CustomMenuGroup)
        ' Disposed only after SetSetting returns, so the state covers the whole rebuild.
        st.Dispose()
    End Sub

#End Region

#Region "PresLinkXL"

    Public Overridable Function ActivateOpenShape(ByVal vWkbName As String _
                        , ByVal vSheetLevelAddr As String _
                        , ByVal vPath As String _
                        , ByVal vFileID As String) As Boolean
        Try
            ' If the PresLink product can't be obtained, PresLinkDispatcher is Nothing and the
            ' call throws; the catch turns that into a logged error and a False result.
            Return PresLinkDispatcher.ActivateOpenShape(vWkbName, vSheetLevelAddr, vPath, vFileID)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError("SendGroupToPPTAsPicture failed.", ex)
        End Try

        ' Reached only through the catch, since the Try returns the dispatcher's result directly.
        Return False
    End Function

    ''' <summary>
    ''' Declared without As, so it returns Object to callers; it has no Try and no state around the
    ''' call.
    ''' </summary>
    Public Overridable Function TestImportTableAsPptTable()
        Return PresLinkDispatcher.TestImportTableAsPptTable()
    End Function
    Public Overridable Sub SendGroupToPPTAsPicture()
        Try
            ' Any failure, including a Nothing dispatcher, is logged and swallowed, so the COM
            ' caller sees no error.
            PresLinkDispatcher.SendGroupToPPTAsPicture()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError("SendGroupToPPTAsPicture failed.", ex)
        End Try
    End Sub

#End Region

#Region " XLink Dispatch "

    Public Overridable Function DMXLinkExportLinkInfoFromWkb(ByVal vWkb As Microsoft.Office.Interop.Excel.Workbook) As BelroRen.LinkItemPieceCollection
        Dim st As New iDMState
        ' Assigning to the function name instead of using Return lets Dispose run before the
        ' method exits with the collection.
        DMXLinkExportLinkInfoFromWkb = XLinkDispatcher.ExportLinkInfoFromWkb(vWkb)
        st.Dispose()
    End Function

    Public Overridable Function DMXLinkUpdateFromIE5(ByVal vSourceInfo As String _
                          , ByVal vIsInTableMode As Boolean _
                           , Optional ByVal vNewOperator As String = "" _
                           , Optional ByVal vMoveDown As Boolean = True _
                           , Optional ByRef rErrMsg As String = "" _
                           , Optional ByVal vReplaceContents As Boolean = False _
                           , Optional ByRef rCellContents As String = "" _
                           , Optional ByVal visContext As Boolean = False _
                           , Optional ByRef rTransferOption As Integer = 0 _
                           , Optional ByRef rChooseOperator As Boolean = False _
                           , Optional ByVal vStyleVar As Object = Nothing) As Boolean
        Dim st As New iDMState
        ' Forwards every argument in order to UpdateFromIE. The ByRef ones (rErrMsg,
        ' rCellContents, rTransferOption, rChooseOperator) are passed on as variables, so values
        ' the dispatcher writes back can reach the COM caller.
        DMXLinkUpdateFromIE5 = XLinkDispatcher.UpdateFromIE(vSourceInfo _
                         , vIsInTableMode _
                          , vNewOperator _
                          , vMoveDown _
                          , rErrMsg _
                          , vReplaceContents _
                          , rCellContents _
                          , visContext _
                          , rTransferOption _
                          , rChooseOperator _
                          , vStyleVar)
        st.Dispose()
    End Function

    Public Overridable Function UpdateFromXLinkApp(ByVal vFormula As String _
                            , ByVal vLinkedPartsVar As Object _
                            , Optional ByVal vMoveDown As Boolean = True _
                            , Optional ByRef rErrMsg As String = "") As Boolean
        Dim st As New iDMState
        UpdateFromXLinkApp = XLinkDispatcher.UpdateFromXLinkApp(vFormula _
                                , vLinkedPartsVar _
                                , vMoveDown _
                                , rErrMsg)
        st.Dispose()
    End Function

    ''' <summary>
    ''' Adds vReplaceContents and rCellContents to the arguments of UpdateFromXLinkApp above; each
    ''' forwards to the XLinkDispatcher method of the same name.
    ''' </summary>
    Public Overridable Function UpdateFromXLinkApp2(ByVal vFormula As String _
                                    , ByVal vLinkedPartsVar As Object _
                                    , Optional ByVal vMoveDown As Boolean = True _
                                    , Optional ByRef rErrMsg As String = "" _
                                    , Optional ByVal vReplaceContents As Boolean = False _
                                    , Optional ByRef rCellContents As String = "") As Boolean
        Dim st As New iDMState
        UpdateFromXLinkApp2 = XLinkDispatcher.UpdateFromXLinkApp2(vFormula _
                                , vLinkedPartsVar _
                                , vMoveDown _
                                , rErrMsg _
                                , vReplaceContents _
                                , rCellContents)
        st.Dispose()
    End Function

    ''' <summary>
    ''' vReplaceContents and vBatchMode carry no ByVal or ByRef, so they default to ByVal; the call
    ''' goes to UpdateAreaFromDMTable, without the 2.
    ''' </summary>
    Public Overridable Function UpdateAreaFromDMTable2(ByVal vTable As Object _
                                    , ByVal vIsInTableMode As Boolean _
                                    , Optional ByRef rErrMsg As String = "" _
                                    , Optional vReplaceContents As Boolean = False _
                                    , Optional vBatchMode As Boolean = False) As Boolean
        Dim st As New iDMState
        UpdateAreaFromDMTable2 = XLinkDispatcher.UpdateAreaFromDMTable(vTable _
                            , vIsInTableMode _
                            , rErrMsg _
                            , vReplaceContents _
                            , vBatchMode)
        st.Dispose()
    End Function

    Public Overridable Function FmlaPieceCount(ByVal vFormula As String, ByVal vFmlaPiece As String) As Integer
        Dim st As New iDMState
        FmlaPieceCount = XLinkDispatcher.FmlaPieceCount(vFormula, vFmlaPiece)
        st.Dispose()
    End Function

    Public Overridable Sub UnlinkSelectedCells()
        Dim st As New iDMState
        XLinkDispatcher.UnlinkSelectedCells()
        st.Dispose()
    End Sub

    Public Overridable Sub CleanUpLinkingMetaData()
        Dim st As New iDMState
        XLinkDispatcher.CleanUpLinkingMetaData()
        st.Dispose()
    End Sub

    Public Overridable Sub ShowLinkedItems()
        Dim st As New iDMState
        XLinkDispatcher.ShowLinkedItems()
        st.Dispose()
    End Sub

    Public Overridable Sub ShowXLinkViewSource()
        Dim st As New iDMState
        XLinkDispatcher.ShowXLinkViewSource()
        st.Dispose()
    End Sub
    Public Overridable Sub EditXLinkViewSource()
        Dim st As New iDMState
        ' RunXLinkMacro opens its own iDMState, so the macro runs with two states alive, this one
        ' created first and disposed last.
        RunXLinkMacro(3)
        st.Dispose()
    End Sub

    ''' <summary>
    ''' Both indexes are passed through unchanged; no range check happens here.
    ''' </summary>
    Public Overridable Sub XLinkEditSource(ByVal vPosition As Integer, ByVal vLinkedPartIdx As Integer)
        Dim st As New iDMState
        XLinkDispatcher.XLinkEditSource(vPosition, vLinkedPartIdx)
        st.Dispose()
    End Sub

    Public Overridable Sub ShowLinkedItemsWorkBook()
        Dim st As New iDMState
        XLinkDispatcher.ShowLinkedItemsWorkBook()
        st.Dispose()
    End Sub

    Public Overridable Sub DMCutFromCoi()
        ' ReplaceNativeCCP is checked before the state is created, so when it returns False
        ' nothing is created or dispatched; the copy and paste variants below follow the same
        ' pattern.
        If Not ReplaceNativeCCP() Then Exit Sub
        Dim st As New iDMState
        XLinkDispatcher.DMCutFromCoi()
        st.Dispose()
    End Sub

    Public Overridable Sub DMCopyFromCoi()
        If Not ReplaceNativeCCP() Then Exit Sub
        Dim st As New iDMState
        XLinkDispatcher.DMCopyFromCoi()
        st.Dispose()
    End Sub

    Public Overridable Sub DMPasteFromCoi()
        If Not ReplaceNativeCCP() Then Exit Sub
        Dim st As New iDMState
        XLinkDispatcher.DMPasteFromCoi()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' Unlike the Coi variants above, DMCut, DMCopy and DMPaste dispatch without the
    ''' ReplaceNativeCCP check.
    ''' </summary>
    Public Overridable Sub DMCut()
        Dim st As New iDMState
        XLinkDispatcher.DMCut()
        st.Dispose()
    End Sub

    Public Overridable Sub DMCopy()
        Dim st As New iDMState
        XLinkDispatcher.DMCopy()
        st.Dispose()
    End Sub

    Public Overridable Sub DMCopyPicture()
        Dim st As New iDMState
        XLinkDispatcher.DMCopyPicture()
        st.Dispose()
    End Sub

    Public Overridable Sub DMPaste()
        Dim st As New iDMState
        XLinkDispatcher.DMPaste()
        st.Dispose()
    End Sub

    Public Overridable Sub DMMoveSheet()
        Dim st As New iDMState
        XLinkDispatcher.DMMoveSheet()
        st.Dispose()
    End Sub

    Public Overridable Sub DMInsertCopiedCells()
        Dim st As New iDMState
        XLinkDispatcher.DMInsertCopiedCells()
        st.Dispose()
    End Sub
    Public Overridable Sub DMFillUp()
        Dim st As New iDMState
        XLinkDispatcher.DMFillUp()
        st.Dispose()
    End Sub
    Public Overridable Sub DMFillDown()
        Dim st As New iDMState
        XLinkDispatcher.DMFillDown()
        st.Dispose()
    End Sub
    Public Overridable Sub DMFillLeft()
        Dim st As New iDMState
        XLinkDispatcher.DMFillLeft()
        st.Dispose()
    End Sub
    Public Overridable Sub DMFillRight()
        Dim st As New iDMState
        XLinkDispatcher.DMFillRight()
        st.Dispose()
    End Sub

    Public Overridable Sub XLinkOptions()
        Dim st As New iDMState

        ' Reading FastTrackDispatcher goes through GetProductDispatcher, which obtains the
        ' FastTrack product's iGlobal and logs its own failure once. A Nothing result here only
        ' adds this log line, and XLinkOptions still runs.
        If FastTrackDispatcher Is Nothing Then
            EvtaTra.Utilities.Logger.LogError("FastTrack dispatcher not available when SDM User Settings requested.  AutoColor changes will not be saved.")
        End If

        XLinkDispatcher.XLinkOptions()
        st.Dispose()
    End Sub

    Public Overridable Sub CreateFormulaWithExternalLink()
        Dim st As New iDMState

        RunXLinkMacro(0)
        st.Dispose()
    End Sub
    Public Overridable Sub LaunchSourceDocumentManager()
        Dim st As New iDMState

        RunXLinkMacro(14)
        st.Dispose()
    End Sub
    Public Overridable Sub ShowXLinkHelp()
        Dim st As New iDMState

        XLinkDispatcher.ShowHelp()
        st.Dispose()
    End Sub

    Public Overridable Sub RunXLinkMacro(ByVal vIndex As Object)
        Dim st As New iDMState
        ' vIndex is passed through as Object unchanged; the callers in this class pass integer
        ' literals.
        XLinkDispatcher.RunMacro(vIndex)
        st.Dispose()
    End Sub

    Public Overridable Function CheckIfCellsAreAvailable(ByVal vNumberOfCellsToCheck As Short _
                          , ByVal vVertical As Boolean _
                          , ByRef rErrorMessage As Object) As Boolean
        ' Runs without an iDMState, unlike its XLink neighbours. rErrorMessage is ByRef Object, so
        ' the dispatcher's message can reach the caller.
        CheckIfCellsAreAvailable = XLinkDispatcher.CheckIfCellsAreAvailable(vNumberOfCellsToCheck, vVertical, rErrorMessage)
    End Function

#End Region

#Region " Shell Thread Switch Printer Batch Management "
    ' Switch printer batch does not use DM state object.
    ' This is designed like this to ensure that a Switch Printer batch is always active during a 
    ' copy/paste operation. If printer switching code happens to run under a Dm State, the Dm State
    ' change event will cause switch printer batch to be terminated and the benefit to be lost.
    Public Overridable Sub StartSwitchPrinterBatch()
        Try
            GaldaTro.SwitchPrinter.StartSwitchPrinterBatch()
        Catch ex As Exception
            ' Errors are logged and swallowed, so the caller continues whether or not a batch
            ' began.
            EvtaTra.Utilities.Logger.LogError("Failed to start the switch printer batch", ex)
        End Try
    End Sub

    Public Overridable Sub EndSwitchPrinterBatch()
        Try
            GaldaTro.SwitchPrinter.EndSwitchPrinterBatch()
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError("Failed to end the switch printer batch", ex)
        End Try
    End Sub


#End Region
End Class
