' The FastTrack toolbar commands that Dispatcher.StyleToggles and Dispatcher.RowsAndColumns
' override: each hands on to TalviDex's iGlobal (FastTrackDispatcher) under an iDMState, as the
' commands in DispatcherBase.vb do.

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports DMVBLibB

Partial Public Class DispatcherBase

    ' --- overridden in Dispatcher.StyleToggles.vb ---
    Public Overridable Sub NextBookmark()
        ' Every command here has the same shape: a new iDMState is built just before the call and
        ' disposed right after it, so each call runs inside that object's lifetime. None of them
        ' uses Using or Try/Finally, so if the call throws, st.Dispose is not reached.
        Dim st As New iDMState
        FastTrackDispatcher.NextBookmark()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' PrevBookmark and NextBookmark form a pair that differs only in which FastTrackDispatcher
    ''' method it calls. Both wrap that call in an iDMState the same way.
    ''' </summary>
    Public Overridable Sub PrevBookmark()
        Dim st As New iDMState
        FastTrackDispatcher.PrevBookmark()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' ClearBookmarks passes no arguments, so any choice of which bookmarks to clear is made inside
    ''' FastTrackDispatcher.ClearBookmarks.
    ''' </summary>
    Public Overridable Sub ClearBookmarks()
        Dim st As New iDMState
        FastTrackDispatcher.ClearBookmarks()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' NextWorksheetLoop and PrevWorksheetLoop form a pair of forward and backward commands. Each
    ''' hands the whole move to FastTrackDispatcher.
    ''' </summary>
    Public Overridable Sub NextWorksheetLoop()
        Dim st As New iDMState
        FastTrackDispatcher.NextWorksheetLoop()
        st.Dispose()
    End Sub

    Public Overridable Sub PrevWorksheetLoop()
        Dim st As New iDMState
        FastTrackDispatcher.PrevWorksheetLoop()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' AutoColorSheet is the only command in this group that does not go through
    ''' FastTrackDispatcher. It gets its target from oDMXLLib.iAutoColor(False) and calls
    ''' AutoColorSheet on the result, still inside an iDMState.
    ''' </summary>
    Public Overridable Sub AutoColorSheet()
        Dim st As New iDMState
        oDMXLLib.iAutoColor(False).AutoColorSheet()
        st.Dispose()
    End Sub

    Public Overridable Sub ApplySheetStyle()
        Dim st As New iDMState
        FastTrackDispatcher.ApplySheetStyle()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' GetDMPaintbrush and ApplyDMPaintbrush are separate commands. Whatever the first one captures
    ''' must be held inside FastTrackDispatcher, because nothing is stored or passed in this class.
    ''' </summary>
    Public Overridable Sub GetDMPaintbrush()
        Dim st As New iDMState
        FastTrackDispatcher.GetDMPaintbrush()
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyDMPaintbrush()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyDMPaintbrush()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' The style toggles share one entry point, FastTrackDispatcher.ApplyStyleToggle, and differ
    ''' only in a literal key string. The key is the method name without "Apply"; for example,
    ''' ApplyCurrencyStyleToggle passes "CurrencyStyleToggle". Renaming a method leaves its key
    ''' unchanged, and the compiler does not check the spelling of a key.
    ''' </summary>
    Public Overridable Sub ApplyGeneralStyleToggle()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("GeneralStyleToggle")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyCurrencyStyleToggle()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("CurrencyStyleToggle")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyPercentStyleToggle()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("PercentStyleToggle")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMultipleStyleToggle()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("MultipleStyleToggle")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyDateStyleToggle()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("DateStyleToggle")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyBinaryStyleToggle()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("BinaryStyleToggle")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyUnderlineStyleToggle()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("UnderlineStyleToggle")
        st.Dispose()
    End Sub

    ''' <summary>
    ''' CenterStyleToggle, HAlignStyleToggle and VAlignStyleToggle are three distinct keys. A change
    ''' to one leaves the other two alignment toggles unaffected.
    ''' </summary>
    Public Overridable Sub ApplyCenterStyleToggle()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("CenterStyleToggle")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyHAlignStyleToggle()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("HAlignStyleToggle")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyVAlignStyleToggle()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("VAlignStyleToggle")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyBorderStyleToggle()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("BorderStyleToggle")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyCellColorStyleToggle()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("CellColorStyleToggle")
        st.Dispose()
    End Sub

    ''' <summary>
    ''' MyStyleToggle1 through MyStyleToggle15 are fifteen methods with one numbered key each;
    ''' ApplyMyStyleToggle7 passes "MyStyleToggle7". A sixteenth toggle would need both a new method
    ''' and a new key.
    ''' </summary>
    Public Overridable Sub ApplyMyStyleToggle1()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("MyStyleToggle1")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyStyleToggle2()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("MyStyleToggle2")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyStyleToggle3()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("MyStyleToggle3")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyStyleToggle4()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("MyStyleToggle4")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyStyleToggle5()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("MyStyleToggle5")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyStyleToggle6()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("MyStyleToggle6")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyStyleToggle7()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("MyStyleToggle7")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyStyleToggle8()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("MyStyleToggle8")
        st.Dispose()
    End Sub

    ''' <summary>
    ''' The numbered key is typed by hand in each method. Copying a method without editing the
    ''' string would send the old key a second time.
    ''' </summary>
    Public Overridable Sub ApplyMyStyleToggle9()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("MyStyleToggle9")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyStyleToggle10()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("MyStyleToggle10")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyStyleToggle11()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("MyStyleToggle11")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyStyleToggle12()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("MyStyleToggle12")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyStyleToggle13()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("MyStyleToggle13")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyStyleToggle14()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("MyStyleToggle14")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyStyleToggle15()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyStyleToggle("MyStyleToggle15")
        st.Dispose()
    End Sub

    ''' <summary>
    ''' The MyColorToggle commands call ApplyLongToggle instead of ApplyStyleToggle. Their keys
    ''' therefore go to a different FastTrackDispatcher method, even though they follow the same
    ''' naming pattern.
    ''' </summary>
    Public Overridable Sub ApplyMyColorToggle1()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyLongToggle("MyColorToggle1")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyColorToggle2()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyLongToggle("MyColorToggle2")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyColorToggle3()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyLongToggle("MyColorToggle3")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyMyColorToggle4()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyLongToggle("MyColorToggle4")
        st.Dispose()
    End Sub

    ' --- overridden in Dispatcher.RowsAndColumns.vb ---
    Public Overridable Sub ApplyMyColorToggle5()
        ' ApplyMyColorToggle5 finishes the MyColorToggle1 to 5 run with key "MyColorToggle5". It
        ' is built exactly like the four before it.
        Dim st As New iDMState
        FastTrackDispatcher.ApplyLongToggle("MyColorToggle5")
        st.Dispose()
    End Sub

    ''' <summary>
    ''' IncreaseDecimal and DecreaseDecimal form a pair with no arguments, so the step size is set
    ''' inside FastTrackDispatcher.
    ''' </summary>
    Public Overridable Sub IncreaseDecimal()
        Dim st As New iDMState
        FastTrackDispatcher.IncreaseDecimal()
        st.Dispose()
    End Sub

    Public Overridable Sub DecreaseDecimal()
        Dim st As New iDMState
        FastTrackDispatcher.DecreaseDecimal()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' IncreaseFontSize and DecreaseFontSize mirror the decimal pair. They pass no size or step.
    ''' </summary>
    Public Overridable Sub IncreaseFontSize()
        Dim st As New iDMState
        FastTrackDispatcher.IncreaseFontSize()
        st.Dispose()
    End Sub

    Public Overridable Sub DecreaseFontSize()
        Dim st As New iDMState
        FastTrackDispatcher.DecreaseFontSize()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' CheckForErrors only forwards the call. Nothing is returned here, so any result has to be
    ''' reported by FastTrackDispatcher itself.
    ''' </summary>
    Public Overridable Sub CheckForErrors()
        Dim st As New iDMState
        FastTrackDispatcher.CheckForErrors()
        st.Dispose()
    End Sub

    Public Overridable Sub LeaderDots()
        Dim st As New iDMState
        FastTrackDispatcher.LeaderDots()
        st.Dispose()
    End Sub

    Public Overridable Sub SumBar()
        Dim st As New iDMState
        FastTrackDispatcher.SumBar()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' ToggleSign calls FastTrackDispatcher directly and creates no iDMState. Whatever iDMState
    ''' sets up and disposes around the other commands does not happen for this one.
    ''' </summary>
    Public Overridable Sub ToggleSign()
        FastTrackDispatcher.ToggleSign()
    End Sub

    ''' <summary>
    ''' The indent, row height and column width toggles use ApplyLongToggle, the same entry point as
    ''' the MyColorToggle commands, with keys "IndentToggle", "RowHeightToggle" and
    ''' "ColWidthToggle".
    ''' </summary>
    Public Overridable Sub ApplyIndentToggle()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyLongToggle("IndentToggle")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyRowHeightToggle()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyLongToggle("RowHeightToggle")
        st.Dispose()
    End Sub

    Public Overridable Sub ApplyColWidthToggle()
        Dim st As New iDMState
        FastTrackDispatcher.ApplyLongToggle("ColWidthToggle")
        st.Dispose()
    End Sub

    ''' <summary>
    ''' The row and column commands share FastTrackDispatcher.RowColumnCommand, which takes a verb
    ''' string and a Boolean. In every row command here the Boolean is False, and in every column
    ''' command it is True; AutoRowHeight passes ("AutoFit", False) and AutoColumnWidth passes
    ''' ("AutoFit", True).
    ''' </summary>
    Public Overridable Sub AutoRowHeight()
        Dim st As New iDMState
        FastTrackDispatcher.RowColumnCommand("AutoFit", False)
        st.Dispose()
    End Sub

    Public Overridable Sub AutoColumnWidth()
        Dim st As New iDMState
        FastTrackDispatcher.RowColumnCommand("AutoFit", True)
        st.Dispose()
    End Sub

    ''' <summary>
    ''' InsertRow and InsertColumn differ only in that Boolean. Both pass the verb "Insert".
    ''' </summary>
    Public Overridable Sub InsertRow()
        Dim st As New iDMState
        FastTrackDispatcher.RowColumnCommand("Insert", False)
        st.Dispose()
    End Sub

    Public Overridable Sub InsertColumn()
        Dim st As New iDMState
        FastTrackDispatcher.RowColumnCommand("Insert", True)
        st.Dispose()
    End Sub

    ''' <summary>
    ''' DeleteRow and DeleteColumn pass "Delete", with False for the row form and True for the
    ''' column form.
    ''' </summary>
    Public Overridable Sub DeleteRow()
        Dim st As New iDMState
        FastTrackDispatcher.RowColumnCommand("Delete", False)
        st.Dispose()
    End Sub

    Public Overridable Sub DeleteColumn()
        Dim st As New iDMState
        FastTrackDispatcher.RowColumnCommand("Delete", True)
        st.Dispose()
    End Sub

    ''' <summary>
    ''' Grouping uses the verb "Group", and ungrouping below uses "Ungroup". The row and column
    ''' forms follow the same False and True rule.
    ''' </summary>
    Public Overridable Sub RowGroup()
        Dim st As New iDMState
        FastTrackDispatcher.RowColumnCommand("Group", False)
        st.Dispose()
    End Sub

    Public Overridable Sub ColumnGroup()
        Dim st As New iDMState
        FastTrackDispatcher.RowColumnCommand("Group", True)
        st.Dispose()
    End Sub

    Public Overridable Sub RowUngroup()
        Dim st As New iDMState
        FastTrackDispatcher.RowColumnCommand("Ungroup", False)
        st.Dispose()
    End Sub

    Public Overridable Sub ColumnUngroup()
        Dim st As New iDMState
        FastTrackDispatcher.RowColumnCommand("Ungroup", True)
        st.Dispose()
    End Sub

    ''' <summary>
    ''' ShowOutlineLevels takes two Booleans. The first is False for rows and True for columns, and
    ''' the second is True to expand and False to collapse. ExpandRowLevels passes (False, True),
    ''' and CollapseColumnLevels passes (True, False).
    ''' </summary>
    Public Overridable Sub ExpandRowLevels()
        Dim st As New iDMState
        FastTrackDispatcher.ShowOutlineLevels(False, True)
        st.Dispose()
    End Sub

    Public Overridable Sub ExpandColumnLevels()
        Dim st As New iDMState
        FastTrackDispatcher.ShowOutlineLevels(True, True)
        st.Dispose()
    End Sub

    Public Overridable Sub CollapseRowLevels()
        Dim st As New iDMState
        FastTrackDispatcher.ShowOutlineLevels(False, False)
        st.Dispose()
    End Sub

    Public Overridable Sub CollapseColumnLevels()
        Dim st As New iDMState
        FastTrackDispatcher.ShowOutlineLevels(True, False)
        st.Dispose()
    End Sub

    ''' <summary>
    ''' Hiding and unhiding go through RowColumnCommand with the verbs "Hide" and "Unhide",
    ''' following the same Boolean rule as the commands above.
    ''' </summary>
    Public Overridable Sub RowHide()
        Dim st As New iDMState
        FastTrackDispatcher.RowColumnCommand("Hide", False)
        st.Dispose()
    End Sub

    Public Overridable Sub ColumnHide()
        Dim st As New iDMState
        FastTrackDispatcher.RowColumnCommand("Hide", True)
        st.Dispose()
    End Sub

    Public Overridable Sub RowUnhide()
        Dim st As New iDMState
        FastTrackDispatcher.RowColumnCommand("Unhide", False)
        st.Dispose()
    End Sub

    Public Overridable Sub ColumnUnhide()
        Dim st As New iDMState
        FastTrackDispatcher.RowColumnCommand("Unhide", True)
        st.Dispose()
    End Sub

    ''' <summary>
    ''' SmartHide takes no arguments. It does not use RowColumnCommand, so it has no row or column
    ''' flag.
    ''' </summary>
    Public Overridable Sub SmartHide()
        Dim st As New iDMState
        FastTrackDispatcher.SmartHide()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' AutoResizeCommentsOnSelectedSheets, like ToggleSign, calls FastTrackDispatcher without
    ''' creating an iDMState.
    ''' </summary>
    Public Overridable Sub AutoResizeCommentsOnSelectedSheets()
        FastTrackDispatcher.AutoResizeCommentsOnSelectedSheets()
    End Sub

    Public Overridable Sub BorderTop()
        Dim st As New iDMState
        FastTrackDispatcher.AutoResizeCommentsOnSelectedSheets()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' Each border command calls a FastTrackDispatcher method that has the same name as the command
    ''' and takes no arguments.
    ''' </summary>
    Public Overridable Sub BorderBottom()
        Dim st As New iDMState
        FastTrackDispatcher.BorderBottom()
        st.Dispose()
    End Sub

    Public Overridable Sub BorderLeft()
        Dim st As New iDMState
        FastTrackDispatcher.BorderLeft()
        st.Dispose()
    End Sub

    Public Overridable Sub BorderRight()
        Dim st As New iDMState
        FastTrackDispatcher.BorderRight()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' BorderOutline and BorderOutlineLight are separate FastTrackDispatcher calls. Any difference
    ''' between the two outlines is decided there.
    ''' </summary>
    Public Overridable Sub BorderOutline()
        Dim st As New iDMState
        FastTrackDispatcher.BorderOutline()
        st.Dispose()
    End Sub

    Public Overridable Sub BorderOutlineLight()
        Dim st As New iDMState
        FastTrackDispatcher.BorderOutlineLight()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' BorderNone is a command of its own and takes no arguments.
    ''' </summary>
    Public Overridable Sub BorderNone()
        Dim st As New iDMState
        FastTrackDispatcher.BorderNone()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' IncreaseZoom and DecreaseZoom form a pair that passes no zoom level, so the step and any
    ''' limits are set inside FastTrackDispatcher.
    ''' </summary>
    Public Overridable Sub IncreaseZoom()
        Dim st As New iDMState
        FastTrackDispatcher.IncreaseZoom()
        st.Dispose()
    End Sub

    Public Overridable Sub DecreaseZoom()
        Dim st As New iDMState
        FastTrackDispatcher.DecreaseZoom()
        st.Dispose()
    End Sub

    ''' <summary>
    ''' TrainingWindowSize is the last overridable command in this part of the class. It forwards to
    ''' FastTrackDispatcher inside an iDMState like the others.
    ''' </summary>
    Public Overridable Sub TrainingWindowSize()
        Dim st As New iDMState
        FastTrackDispatcher.TrainingWindowSize()
        st.Dispose()
    End Sub

End Class
