' Unhides the Excel worksheets and ranges that a reference points into, asking the user first, and
' later offers to hide them again. Each public unhide call wraps its target in an IHideableItem
' and asks DoesUserWantToUnhide; if the unhide succeeds, the item is pushed onto a per-instance
' stack. RehideUnhiddenItemsIfDesired pops that stack, so items are rehidden in reverse order, and
' it can spare whatever overlaps a keep-visible range. The "always" answers live in shared fields
' cached from the current user's registry, so they apply to every instance, while the stack of
' unhidden items belongs to one instance. Errors are logged and become False rather than being
' thrown.
Imports TalviDex.SmartAuditing
Imports EvtaTra.Utilities
Imports BelreVo.Utilities.Atlas
Imports Logger = EvtaTra.Utilities.Logger
Imports Microsoft.Office.Interop.Excel
Namespace SmartAuditing
Partial Public Class HiddenTypeHelper
    ''' <summary>
    ''' Last-in-first-out order: when a sheet is unhidden before a range inside it, rehiding hides
    ''' the range first and the sheet last.
    ''' </summary>
    Private ReadOnly _unhiddenItems As New Stack(Of IHideableItem)
    ''' <summary>
    ''' Nothing until first read; after that it holds the registry value for the rest of the
    ''' process, shared by all instances.
    ''' </summary>
    Private Shared _cachedAlwaysUnhideHidden As Boolean?
    Private Shared _cachedAlwaysRehideUnhidden As Boolean?

    ''' <summary>
    ''' Returns True only when the unhide was allowed (by the prompt, a remembered answer or silent
    ''' mode) and the sheet was made visible. A null argument is thrown, caught and logged here, so
    ''' the caller just gets False.
    ''' </summary>
    Public Function UnhideWorksheetIfDesired(worksheet As Worksheet) As Boolean
        Try
            If worksheet Is Nothing Then
                Throw New ArgumentNullException(NameOf(worksheet))
            End If
            If DoesUserWantToUnhide(HiddenType.Worksheet) Then
                Dim hideableItem As IHideableItem = New HideableWorksheet(worksheet)
                Return UnhideItem(hideableItem)
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same flow as UnhideWorksheetIfDesired, but unhides the entire rows and columns under the
    ''' range.
    ''' </summary>
    Public Function UnhideRangeIfDesired(range As Range) As Boolean
        Try
            If range Is Nothing Then
                Throw New ArgumentNullException(NameOf(range))
            End If
            If DoesUserWantToUnhide(HiddenType.Range) Then
                Dim hideableItem As IHideableItem = New HideableRange(range)
                Return UnhideItem(hideableItem)
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Only successful unhides are recorded, so a failed Unhide is never offered for rehiding.
    ''' </summary>
    Private Function UnhideItem(hideableItem As IHideableItem) As Boolean
        Dim unhiddenSuccessfully = hideableItem.Unhide()
        If unhiddenSuccessfully Then
            _unhiddenItems.Push(hideableItem)
        End If
        Return unhiddenSuccessfully
    End Function

    Private Function DoesUserWantToUnhide(itemType As HiddenType) As Boolean
        Try
            ' The remembered answer is checked before silent mode, and either one skips the
            ' prompt. Any exception, including one from the dialog, counts as No.
            If AlwaysUnhideHidden Then Return True
            If InternalIsGlobalMsgBoxSilentModeOn Then Return True ' We don't need to show a prompt if we're in silent mode.  This will result in all hidden items being unhidden, but that's the desired behavior in silent mode
            Dim response As PromptUserResponse
            If itemType = HiddenType.Worksheet Then
                response = ShowUnhideWorksheetPrompt()
            ElseIf itemType = HiddenType.Range Then
                response = ShowUnhideRangePrompt()
            End If
            ' Choosing "remember" writes through to the registry, so later calls in this and every
            ' other instance return True without prompting.
            If response = PromptUserResponse.YesRememberMyAnswer Then
                AlwaysUnhideHidden = True
            End If
            Return response = PromptUserResponse.YesOnlyThisOnce OrElse response = PromptUserResponse.YesRememberMyAnswer
        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Items overlapping keepVisibleRange on its own sheet, and that range's own worksheet, are
    ''' left visible.
    ''' </summary>
    Public Sub RehideUnhiddenItemsIfDesired(Optional keepVisibleRange As Range = Nothing)
        ' No prompt is shown when nothing was unhidden. If the user declines, the Else branch
        ' still empties the stack, so the same items are not offered again on the next call.
        If _unhiddenItems.Count > 0 AndAlso DoesUserWantToRehide() Then
            Dim visibilityContext As VisibilityContext = Nothing
            If keepVisibleRange IsNot Nothing Then
                visibilityContext = New VisibilityContext(keepVisibleRange)
            End If
            While _unhiddenItems.Count > 0
                ' Pop runs before the Try, so a failing Rehide still removes its item and the loop
                ' always ends. Rehide's Boolean result is not used.
                Dim hideableItem = _unhiddenItems.Pop
                Try
                    hideableItem.Rehide(visibilityContext)
                Catch ex As Exception
                    Logger.LogError("Couldn't rehide previously unhidden item", ex)
                End Try

            End While
        Else
            _unhiddenItems.Clear()
        End If
    End Sub

    Private Function DoesUserWantToRehide() As Boolean
        Try
            ' Because the remembered answer is checked before silent mode, a user who chose to
            ' always rehide still gets rehiding in silent mode.
            If AlwaysRehideUnhidden Then Return True
            If InternalIsGlobalMsgBoxSilentModeOn Then Return False ' We'll end up with hidden cells left around, but that's the desired behavior in silent mode
            Dim response = ShowRehidePrompt()
            If response = PromptUserResponse.YesRememberMyAnswer Then
                AlwaysRehideUnhidden = True
            End If
            Return response = PromptUserResponse.YesOnlyThisOnce OrElse response = PromptUserResponse.YesRememberMyAnswer
        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An enum which indicates how the prompt was answered
    ''' </summary>
    Public Enum PromptUserResponse
        ''' <summary>
        ''' Values 0, 1 and 2 line up with the order of the labels in GetPromptButtonLabels, and the
        ''' dialog result is used directly as this enum.
        ''' </summary>
        YesOnlyThisOnce = 0
        YesRememberMyAnswer = 1
        No = 2
    End Enum

    Friend Overridable Function ShowRehidePrompt() As PromptUserResponse
        Return CustomDialog.ShowDialog("BelreVo", "Would you like to rehide the reference(s) that were opened while using Smart Auditing?", GetPromptButtonLabels, IconType.None, 2, 2, False, True, True, IntPtr.Zero, True)
    End Function

    Friend Overridable Function ShowUnhideRangePrompt() As PromptUserResponse
        Return CustomDialog.ShowDialog("BelreVo", "The reference you selected is to a range that is currently hidden.  Would you like to unhide it now?", GetPromptButtonLabels, IconType.None, 0, 2, False, True, True, IntPtr.Zero, True)
    End Function

    Friend Overridable Function ShowUnhideWorksheetPrompt() As PromptUserResponse
        Return CustomDialog.ShowDialog("BelreVo", "The reference you selected is to a range in a worksheet that is currently hidden.  Would you like to unhide it now?", GetPromptButtonLabels, IconType.None, 0, 2, False, True, True, IntPtr.Zero, True)
    End Function

    Private Shared Function GetPromptButtonLabels() As String()

        ' Keep this order in step with the PromptUserResponse values, because the chosen button is
        ' read as that enum.
        Return {"Yes, only this once", "Yes, remember my answer", "No"}

    End Function

    Private Enum HiddenType
        Range = 0
        Worksheet = 1
    End Enum

    ''' <summary>
    ''' These members are Overridable, so a subclass can replace the stored answers, the silent-mode
    ''' flag and the three prompts without going through the registry.
    ''' </summary>
    Friend Overridable Property AlwaysUnhideHidden As Boolean
        Get
            AlwaysUnhideHidden = AlwaysUnhideHiddenSetting
        End Get
        Set(value As Boolean)
            AlwaysUnhideHiddenSetting = value
        End Set
    End Property

    Friend Overridable Property AlwaysRehideUnhidden As Boolean
        Get
            AlwaysRehideUnhidden = AlwaysRehideUnhiddenSetting
        End Get
        Set(value As Boolean)
            AlwaysRehideUnhiddenSetting = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the two cached settings, this is read fresh on every access.
    ''' </summary>
    Friend Overridable ReadOnly Property InternalIsGlobalMsgBoxSilentModeOn As Boolean
        Get
            InternalIsGlobalMsgBoxSilentModeOn = UIExtensions.IsGlobalMsgBoxSilentModeOn
        End Get
    End Property

    ''' <summary>
    ''' This class is used to define a range or group of ranges that should be excluded from rehiding, for example if you are about to unhide a hidden sheet but the current sheet has a name which was set by unhiding a hidden sheet earlier.
    ''' We don't need to hide those hidden ranges because they will still be visible when the user selects the range
    ''' </summary>
    Private Class VisibilityContext
        ''' <summary>
        ''' Taken once from the range, so Rehide can compare sheets by reference and call Intersect
        ''' through the same Application.
        ''' </summary>
        Public ReadOnly Property TargetApplication As Microsoft.Office.Interop.Excel.Application
        Public ReadOnly Property TargetWorksheet As Worksheet
        Public ReadOnly Property TargetRange As Range
        Public Sub New(range As Range)
            TargetRange = range
            TargetWorksheet = range.Worksheet
            TargetApplication = range.Application
        End Sub
    End Class

    ''' <summary>
    ''' Excel hides by whole row or column, not by cell, so this unhides the entire rows and columns
    ''' the range spans. HideableComponents flags record which of them were fully hidden, so Rehide
    ''' restores only those.
    ''' </summary>
    Private Class HideableRange
        Implements IHideableItem
        Private ReadOnly _range As Range
        Private ReadOnly _entireRow As Range
        Private ReadOnly _entireColumn As Range
        Private _unhiddenComponents As HideableComponents
        <Flags>
        Private Enum HideableComponents
            None = 0
            Row = 1
            Column = 2
        End Enum

        Public Sub New(range As Range)
            If range Is Nothing Then
                Throw New ArgumentNullException(NameOf(range))
            End If
            _range = range
            _entireRow = range.EntireRow
            _entireColumn = range.EntireColumn
        End Sub

        Public Function Unhide() As Boolean Implements IHideableItem.Unhide
            Try
                Dim hiddenComponents As HideableComponents
                ' Partly hidden rows or columns (Hidden is then null) are unhidden but not recorded,
                ' so Rehide never hides the ones that were visible.
                Dim rowHidden As Object = _entireRow.Hidden
                ' Anything other than exactly False is unhidden. For example, if rows 3 to 5 are
                ' all hidden and the columns are visible, only the Row flag (1) is recorded, so
                ' Rehide hides rows 3 to 5 again and leaves the columns alone.
                If Not Equals(rowHidden, False) Then
                    _entireRow.Hidden = False
                    If Equals(rowHidden, True) Then hiddenComponents = hiddenComponents Or HideableComponents.Row
                End If
                Dim columnHidden As Object = _entireColumn.Hidden
                If Not Equals(columnHidden, False) Then
                    _entireColumn.Hidden = False
                    If Equals(columnHidden, True) Then hiddenComponents = hiddenComponents Or HideableComponents.Column
                End If
                ' Overwritten on each call, so a second Unhide on the same object replaces the
                ' earlier record.
                _unhiddenComponents = hiddenComponents
                Return True
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
            Return False
        End Function

        Public Function Rehide(Optional keepVisibleContext As VisibilityContext = Nothing) As Boolean Implements IHideableItem.Rehide
            Try
                ' This is a reference comparison: nothing is rehidden when this is the
                ' keep-visible range object itself. With no context, ?. gives Nothing and the test
                ' is False, because the constructor guarantees _range is not Nothing.
                If _range Is keepVisibleContext?.TargetRange Then Return True
                If ShouldRehideComponent(HideableComponents.Row, keepVisibleContext) Then
                    _entireRow.Hidden = True
                End If
                If ShouldRehideComponent(HideableComponents.Column, keepVisibleContext) Then
                    _entireColumn.Hidden = True
                End If
                Return True
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
            Return False
        End Function

        Private Function ShouldRehideComponent(component As HideableComponents, keepVisibleContext As VisibilityContext) As Boolean
            ' A row or column that wasn't fully hidden before Unhide is never hidden again.
            If Not _unhiddenComponents.HasFlag(component) Then Return False
            Dim rangeComponent As Range
            If component = HideableComponents.Row Then
                rangeComponent = _entireRow
            ElseIf component = HideableComponents.Column Then
                rangeComponent = _entireColumn
            End If
            'If we don't have a visibility context, or the target worksheet is different from the active sheet, or our range doesn't intersect with the visibility context's range (cell range not whole columns and rows) we rehide the row/column.  If it's unhidden on this sheet it should be rehidden after returning to the calling sheet.
            Return keepVisibleContext Is Nothing OrElse _range.Worksheet IsNot keepVisibleContext.TargetWorksheet OrElse keepVisibleContext.TargetApplication.Intersect(keepVisibleContext.TargetRange, rangeComponent) Is Nothing
        End Function
    End Class


    ''' <summary>
    ''' The sheet-level counterpart, which switches Visible between xlSheetVisible and
    ''' xlSheetHidden.
    ''' </summary>
    Private Class HideableWorksheet
        Implements IHideableItem
        Private ReadOnly _worksheet As Worksheet
        Public Sub New(worksheet As Worksheet)
            If worksheet Is Nothing Then
                Throw New ArgumentNullException(NameOf(worksheet))
            End If
            _worksheet = worksheet
        End Sub

        Public Function Unhide() As Boolean Implements IHideableItem.Unhide
            Try
                ' The sheet's earlier visibility isn't recorded, so Rehide always sets
                ' xlSheetHidden, whatever state the sheet was in before.
                _worksheet.Visible = XlSheetVisibility.xlSheetVisible
                Return True
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
            Return False
        End Function


        Public Function Rehide(Optional keepVisibleContext As VisibilityContext = Nothing) As Boolean Implements IHideableItem.Rehide
            Try
                ' The keep-visible range's own sheet stays visible. With no context, ?. gives
                ' Nothing and the sheet is hidden.
                If _worksheet Is keepVisibleContext?.TargetWorksheet Then Return True
                _worksheet.Visible = XlSheetVisibility.xlSheetHidden
                Return True
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
            Return False
        End Function

    End Class


    ''' <summary>
    ''' Both methods report failure through their Boolean result rather than by throwing.
    ''' </summary>
    Private Interface IHideableItem
        Function Unhide() As Boolean
        Function Rehide(Optional keepVisibleContext As VisibilityContext = Nothing) As Boolean
    End Interface

    ''' <summary>
    ''' The smart auditing setting AlwaysUnhideHidden, read once from the product's registry key and written
    ''' back there when set.
    ''' </summary>
    Friend Shared Property AlwaysUnhideHiddenSetting As Boolean
        Get
            ' Read lazily on first access from HKEY_CURRENT_USER and converted to Boolean.
            ' Registry changes made by anything other than this setter are not seen for the rest
            ' of the process.
            If Not _cachedAlwaysUnhideHidden.HasValue Then _cachedAlwaysUnhideHidden = oDMVBLib.iString(False).ConvertToBool(oDMVBLib.iProduct().DMProductGetRegKeyValue("AlwaysUnhideHidden", False, "", HKEY_CURRENT_USER))
            Return _cachedAlwaysUnhideHidden.Value
        End Get
        Set(value As Boolean)
            ' The cache is set before the registry write, so even if the write throws, the new
            ' value stays in effect for this process.
            _cachedAlwaysUnhideHidden = value
            oDMVBLib.iProduct().DMProductSetRegKeyValue("AlwaysUnhideHidden", value, False, "", HKEY_CURRENT_USER)
        End Set
    End Property

    ''' <summary>
    ''' The smart auditing setting AlwaysRehideUnhidden, read once from the product's registry key and written
    ''' back there when set.
    ''' </summary>
    Friend Shared Property AlwaysRehideUnhiddenSetting As Boolean
        Get
            ' Uses the same lazy read-and-cache as AlwaysUnhideHiddenSetting, under its own
            ' registry value.
            If Not _cachedAlwaysRehideUnhidden.HasValue Then _cachedAlwaysRehideUnhidden = oDMVBLib.iString(False).ConvertToBool(oDMVBLib.iProduct().DMProductGetRegKeyValue("AlwaysRehideUnhidden", False, "", HKEY_CURRENT_USER))
            Return _cachedAlwaysRehideUnhidden.Value
        End Get
        Set(value As Boolean)
            _cachedAlwaysRehideUnhidden = value
            oDMVBLib.iProduct().DMProductSetRegKeyValue("AlwaysRehideUnhidden", value, False, "", HKEY_CURRENT_USER)
        End Set
    End Property
End Class
End Namespace
