' The FastTrack commands that Dispatcher.WindowsAndTables and Dispatcher.TogglePopups override:
' each hands on to the product that holds it (TalviDex's iGlobal; GaldaTro's AutoColor) under a DM
' state, as DispatcherBase's own commands do.

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports DMVBLibB

Partial Public Class DispatcherBase

    ' --- overridden in Dispatcher.WindowsAndTables.vb ---
    Public Overridable Sub MaxWindowSize()
        ' Each FastTrack command below keeps one order: the DM state is created, the product's
        ' method runs, and then the state is disposed. Work added in an override belongs between
        ' those two steps, so that it runs inside the state's lifetime.
        Dim st As New iDMState
        FastTrackDispatcher.MaxWindowSize()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' FirstWorksheet and LastWorksheet are separate entry points with no argument, so which end is
    ''' meant depends on which method the caller runs.
    ''' </summary>
    Public Overridable Sub FirstWorksheet()
        Dim st As New iDMState
        FastTrackDispatcher.FirstWorksheet()
        st.Dispose()
    End Sub

    Public Overridable Sub LastWorksheet()
        Dim st As New iDMState
        FastTrackDispatcher.LastWorksheet()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' The two AutoColor commands are the only ones here that go to oDMXLLib instead of
    ''' FastTrackDispatcher, and each fetches the AutoColor object anew on every call.
    ''' </summary>
    Public Overridable Sub AutoColorWorkbook()
        Dim st As New iDMState
        ' The same False argument goes to iAutoColor here and in AutoColorSelection, so both
        ' commands get the object the same way.
        oDMXLLib.iAutoColor(False).AutoColorWorkbook()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' Each direction has its own method with no parameters on FastTrackDispatcher, so a caller
    ''' picks the direction by the method it runs, not by an argument.
    ''' </summary>
    Public Overridable Sub ShiftDecimalLeft()
        Dim st As New iDMState
        FastTrackDispatcher.ShiftDecimalLeft()
        st.Dispose()
    End Sub

    Public Overridable Sub ShiftDecimalRight()
        Dim st As New iDMState
        FastTrackDispatcher.ShiftDecimalRight()
        st.Dispose()
    End Sub

    Public Overridable Sub WrapText()
        Dim st As New iDMState
        FastTrackDispatcher.WrapText()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' ApplyRightIndentToggle takes no argument, so whatever the toggle flips between is decided
    ''' inside FastTrackDispatcher, not here.
    ''' </summary>
    Public Overridable Sub ApplyRightIndentToggle()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyRightIndentToggle()
        st.Dispose()
    End Sub

    Public Overridable Sub Gridlines()
        Dim st As New iDMState
        FastTrackDispatcher.Gridlines()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' WindowToggle and the six placement commands that follow (maximize, top, bottom, left, right,
    ''' center) each hand on a single call with no parameters. None of them reads or passes a window
    ''' reference of its own.
    ''' </summary>
    Public Overridable Sub WindowToggle()
        Dim st As New iDMState
        FastTrackDispatcher.WindowToggle()
        st.Dispose()
    End Sub

    Public Overridable Sub WindowMaximize()
        Dim st As New iDMState
        FastTrackDispatcher.WindowMaximize()
        st.Dispose()
    End Sub

    Public Overridable Sub WindowTopHalf()
        Dim st As New iDMState
        FastTrackDispatcher.WindowTopHalf()
        st.Dispose()
    End Sub

    Public Overridable Sub WindowBottomHalf()
        Dim st As New iDMState
        FastTrackDispatcher.WindowBottomHalf()
        st.Dispose()
    End Sub

    Public Overridable Sub WindowLeftHalf()
        Dim st As New iDMState
        FastTrackDispatcher.WindowLeftHalf()
        st.Dispose()
    End Sub

    Public Overridable Sub WindowRightHalf()
        Dim st As New iDMState
        FastTrackDispatcher.WindowRightHalf()
        st.Dispose()
    End Sub

    Public Overridable Sub WindowCenter()
        Dim st As New iDMState
        FastTrackDispatcher.WindowCenter()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' Unlike its neighbours, this base version takes no DM state and makes no product call; it
    ''' only passes its own name to LogCommandWithoutLogic.
    ''' </summary>
    Public Overridable Sub CleanUpNumberFormats()
        LogCommandWithoutLogic("CleanUpNumberFormats")
    End Sub

    Public Overridable Sub CleanUpNames()
        Dim st As New iDMState
        FastTrackDispatcher.CleanUpNames()
        st.Dispose()
    End Sub

    Public Overridable Sub AutoColorSelection()
        Dim st As New iDMState
        oDMXLLib.iAutoColor(False).AutoColorSelection()
        st.Dispose()
    End Sub

    Public Overridable Sub TableFormattingWizard()
        Dim st As New iDMState
        FastTrackDispatcher.TableFormattingWizard()
        st.Dispose()
    End Sub

    Public Overridable Sub QuickVersionUp()
        Dim st As New iDMState
        FastTrackDispatcher.QuickVersionUp()
        st.Dispose()
    End Sub

    Public Overridable Sub QuickDivide()
        Dim st As New iDMState
        FastTrackDispatcher.QuickDivide()
        st.Dispose()
    End Sub

    Public Overridable Sub QuickMultiply()
        Dim st As New iDMState
        FastTrackDispatcher.QuickMultiply()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' The five ApplyMyTableStyleToggle commands share one FastTrackDispatcher method and differ
    ''' only in the slot number they pass, from 1 to 5. A sixth slot would need a new method that
    ''' passes 6.
    ''' </summary>
    Public Overridable Sub ApplyMyTableStyleToggle1()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyMyTableStyleToggle(1)
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyTableStyleToggle2()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyMyTableStyleToggle(2)
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyTableStyleToggle3()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyMyTableStyleToggle(3)
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyTableStyleToggle4()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyMyTableStyleToggle(4)
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyTableStyleToggle5()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyMyTableStyleToggle(5)
        st.Dispose()
    End Sub

    ''' <summary>
    ''' IncreaseTableSize and DecreaseTableSize, like the decimal shifts, are a pair of calls
    ''' without arguments, one for each direction.
    ''' </summary>
    Public Overridable Sub IncreaseTableSize()
        Dim st As New iDMState
        FastTrackDispatcher.IncreaseTableSize()
        st.Dispose()
    End Sub

    Public Overridable Sub DecreaseTableSize()
        Dim st As New iDMState
        FastTrackDispatcher.DecreaseTableSize()
        st.Dispose()
    End Sub

    Public Overridable Sub ToggleCase()
        Dim st As New iDMState
        FastTrackDispatcher.ToggleCase()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' ResetUsedRange and ResetUsedRanges are distinct FastTrackDispatcher methods, and only the
    ''' final letter of the name picks which one runs, so take care when wiring a caller.
    ''' </summary>
    Public Overridable Sub ResetUsedRange()
        Dim st As New iDMState
        FastTrackDispatcher.ResetUsedRange()
        st.Dispose()
    End Sub

    Public Overridable Sub ResetUsedRanges()
        Dim st As New iDMState
        FastTrackDispatcher.ResetUsedRanges()
        st.Dispose()
    End Sub

    Public Overridable Sub AdjustRows()
        Dim st As New iDMState
        FastTrackDispatcher.AdjustRows()
        st.Dispose()
    End Sub

    Public Overridable Sub AdjustColumns()
        Dim st As New iDMState
        FastTrackDispatcher.AdjustColumns()
        st.Dispose()
    End Sub

    Public Overridable Sub ToggleList()
        Dim st As New iDMState
        FastTrackDispatcher.ToggleList()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' ReturnToAuditedCell takes no cell, so whatever cell it returns to is not passed in from
    ''' here.
    ''' </summary>
    Public Overridable Sub ReturnToAuditedCell()
        Dim st As New iDMState
        FastTrackDispatcher.ReturnToAuditedCell()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' CopyRowColInfo and PasteRowColInfo both just hand on, and neither stores anything in these
    ''' methods. So whatever links the copy to the later paste lies outside these two methods.
    ''' </summary>
    Public Overridable Sub CopyRowColInfo()
        Dim st As New iDMState
        FastTrackDispatcher.CopyRowColInfo()
        st.Dispose()
    End Sub

    ' --- overridden in Dispatcher.TogglePopups.vb ---
    Public Overridable Sub PasteRowColInfo()
        Dim st As New iDMState
        FastTrackDispatcher.PasteRowColInfo()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' Like the row and column info pair, the exact-formula copy and paste keep nothing in these
    ''' methods between the two calls.
    ''' </summary>
    Public Overridable Sub CopyExactFormulas()
        Dim st As New iDMState
        FastTrackDispatcher.CopyExactFormulas()
        st.Dispose()
    End Sub

    Public Overridable Sub PasteExactFormulas()
        Dim st As New iDMState
        FastTrackDispatcher.PasteExactFormulas()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' RunMacro and RunFastTrackMacro reach two overloads of FastTrackDispatcher.RunMacro: this one
    ''' with no argument, and the next with the caller's vIndex.
    ''' </summary>
    Public Overridable Sub RunMacro()
        Dim st As New iDMState
        FastTrackDispatcher.RunMacro()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' vIndex is an untyped Object passed on as it is, and no check of its value is made here.
    ''' </summary>
    Public Overridable Sub RunFastTrackMacro(vIndex As [Object])
        Dim st As New iDMState
        FastTrackDispatcher.RunMacro(vIndex)
        st.Dispose()
    End Sub

    ''' <summary>
    ''' Like CleanUpNumberFormats, the base version only logs its name and takes no DM state.
    ''' </summary>
    Public Overridable Sub RunCustomMacro(Optional vIndex As [Object] = -1)
        LogCommandWithoutLogic("RunCustomMacro")
    End Sub

    ''' <summary>
    ''' Each popup updater passes two strings to UpdateFastTrackTogglePopup: its own method name,
    ''' and the toggle name, which is that name without the leading Update and the trailing Popup.
    ''' For example, UpdateGeneralStyleTogglePopup gives GeneralStyleToggle. A new updater must keep
    ''' both strings in step with its own name.
    ''' </summary>
    Public Overridable Sub UpdateGeneralStyleTogglePopup()
        ' No DM state is taken around the popup updates; they go through
        ' UpdateFastTrackTogglePopup rather than calling FastTrackDispatcher directly.
        UpdateFastTrackTogglePopup("UpdateGeneralStyleTogglePopup", "GeneralStyleToggle")
    End Sub

    Public Overridable Sub UpdateCurrencyStyleTogglePopup()
        UpdateFastTrackTogglePopup("UpdateCurrencyStyleTogglePopup", "CurrencyStyleToggle")
    End Sub

    Public Overridable Sub UpdatePercentStyleTogglePopup()
        UpdateFastTrackTogglePopup("UpdatePercentStyleTogglePopup", "PercentStyleToggle")
    End Sub

    Public Overridable Sub UpdateMultipleStyleTogglePopup()
        UpdateFastTrackTogglePopup("UpdateMultipleStyleTogglePopup", "MultipleStyleToggle")
    End Sub

    Public Overridable Sub UpdateDateStyleTogglePopup()
        UpdateFastTrackTogglePopup("UpdateDateStyleTogglePopup", "DateStyleToggle")
    End Sub

    Public Overridable Sub UpdateBinaryStyleTogglePopup()
        UpdateFastTrackTogglePopup("UpdateBinaryStyleTogglePopup", "BinaryStyleToggle")
    End Sub

    Public Overridable Sub UpdateUnderlineStyleTogglePopup()
        UpdateFastTrackTogglePopup("UpdateUnderlineStyleTogglePopup", "UnderlineStyleToggle")
    End Sub

    Public Overridable Sub UpdateCenterStyleTogglePopup()
        UpdateFastTrackTogglePopup("UpdateCenterStyleTogglePopup", "CenterStyleToggle")
    End Sub

    Public Overridable Sub UpdateHAlignStyleTogglePopup()
        UpdateFastTrackTogglePopup("UpdateHAlignStyleTogglePopup", "HAlignStyleToggle")
    End Sub

    Public Overridable Sub UpdateVAlignStyleTogglePopup()
        UpdateFastTrackTogglePopup("UpdateVAlignStyleTogglePopup", "VAlignStyleToggle")
    End Sub

    Public Overridable Sub UpdateBorderStyleTogglePopup()
        UpdateFastTrackTogglePopup("UpdateBorderStyleTogglePopup", "BorderStyleToggle")
    End Sub

    Public Overridable Sub UpdateCellColorStyleTogglePopup()
        UpdateFastTrackTogglePopup("UpdateCellColorStyleTogglePopup", "CellColorStyleToggle")
    End Sub

    ''' <summary>
    ''' The numbered style toggles run from MyStyleToggle1 to MyStyleToggle15, each with its own
    ''' updater. The number sits inside both strings, so a copied method must change it in both
    ''' places.
    ''' </summary>
    Public Overridable Sub UpdateMyStyleToggle1Popup()
        UpdateFastTrackTogglePopup("UpdateMyStyleToggle1Popup", "MyStyleToggle1")
    End Sub

    Public Overridable Sub UpdateMyStyleToggle2Popup()
        UpdateFastTrackTogglePopup("UpdateMyStyleToggle2Popup", "MyStyleToggle2")
    End Sub

    Public Overridable Sub UpdateMyStyleToggle3Popup()
        UpdateFastTrackTogglePopup("UpdateMyStyleToggle3Popup", "MyStyleToggle3")
    End Sub

    Public Overridable Sub UpdateMyStyleToggle4Popup()
        UpdateFastTrackTogglePopup("UpdateMyStyleToggle4Popup", "MyStyleToggle4")
    End Sub

    Public Overridable Sub UpdateMyStyleToggle5Popup()
        UpdateFastTrackTogglePopup("UpdateMyStyleToggle5Popup", "MyStyleToggle5")
    End Sub

    Public Overridable Sub UpdateMyStyleToggle6Popup()
        UpdateFastTrackTogglePopup("UpdateMyStyleToggle6Popup", "MyStyleToggle6")
    End Sub

    Public Overridable Sub UpdateMyStyleToggle7Popup()
        UpdateFastTrackTogglePopup("UpdateMyStyleToggle7Popup", "MyStyleToggle7")
    End Sub

    Public Overridable Sub UpdateMyStyleToggle8Popup()
        UpdateFastTrackTogglePopup("UpdateMyStyleToggle8Popup", "MyStyleToggle8")
    End Sub

    Public Overridable Sub UpdateMyStyleToggle9Popup()
        UpdateFastTrackTogglePopup("UpdateMyStyleToggle9Popup", "MyStyleToggle9")
    End Sub

    Public Overridable Sub UpdateMyStyleToggle10Popup()
        UpdateFastTrackTogglePopup("UpdateMyStyleToggle10Popup", "MyStyleToggle10")
    End Sub

    Public Overridable Sub UpdateMyStyleToggle11Popup()
        UpdateFastTrackTogglePopup("UpdateMyStyleToggle11Popup", "MyStyleToggle11")
    End Sub

    Public Overridable Sub UpdateMyStyleToggle12Popup()
        UpdateFastTrackTogglePopup("UpdateMyStyleToggle12Popup", "MyStyleToggle12")
    End Sub

    Public Overridable Sub UpdateMyStyleToggle13Popup()
        UpdateFastTrackTogglePopup("UpdateMyStyleToggle13Popup", "MyStyleToggle13")
    End Sub

    Public Overridable Sub UpdateMyStyleToggle14Popup()
        UpdateFastTrackTogglePopup("UpdateMyStyleToggle14Popup", "MyStyleToggle14")
    End Sub

    Public Overridable Sub UpdateMyStyleToggle15Popup()
        UpdateFastTrackTogglePopup("UpdateMyStyleToggle15Popup", "MyStyleToggle15")
    End Sub

    ''' <summary>
    ''' The color toggles are a separate numbered set, MyColorToggle1 to MyColorToggle4, built the
    ''' same way as the style toggles.
    ''' </summary>
    Public Overridable Sub UpdateMyColorToggle1Popup()
        UpdateFastTrackTogglePopup("UpdateMyColorToggle1Popup", "MyColorToggle1")
    End Sub

    Public Overridable Sub UpdateMyColorToggle2Popup()
        UpdateFastTrackTogglePopup("UpdateMyColorToggle2Popup", "MyColorToggle2")
    End Sub

    Public Overridable Sub UpdateMyColorToggle3Popup()
        UpdateFastTrackTogglePopup("UpdateMyColorToggle3Popup", "MyColorToggle3")
    End Sub

    Public Overridable Sub UpdateMyColorToggle4Popup()
        UpdateFastTrackTogglePopup("UpdateMyColorToggle4Popup", "MyColorToggle4")
    End Sub

End Class
