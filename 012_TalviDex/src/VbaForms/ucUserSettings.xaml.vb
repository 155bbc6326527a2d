' Backs a user-settings window. Its constructor registers the form, builds the controls and fills
' them, and its change handlers respond to edits by enabling the Apply button. Export and restore
' go through a save manager built over gUserSettings. Restore first writes a timestamped backup of
' gUserSettings, then loads defaults into UserSettings and refreshes the fields. Deletion helpers
' compare the style collections in UserSettings with those in gUserSettings by name and pass the
' ones missing from gUserSettings to database save routines. Two interval text boxes clamp their
' input to 0 through 254 and revert unparseable text to the last accepted value.
Imports DMADAL.Extensions
Imports System.Windows.Markup
Imports DMVBLibB

Namespace VbaForms

Partial Public Class fUserSettings
    Inherits DMVBLibB.ValidSettingCompatibleWindow
    Implements System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' Registers this instance in mDOM.currentUserSettingForm before InitializeComponent, and
    ''' stores the scratch workbook before InitializeFields runs; the undo button is hidden only
    ''' after the fields are filled.
    ''' </summary>
    Public Sub New(scratchWkb As ScratchWorkbook)
        MyBase.New(mDOM.ExcelHandle)
        mDOM.currentUserSettingForm = Me
        InitializeComponent()
        ScratchPadWorkbook = scratchWkb
        InitializeFields()
        QAbtnAboutUndo.Visible = False
    End Sub

#Region "SaveManager"
    ''' <summary>
    ''' Each read builds a fresh UserSettingsSaveManager over whatever gUserSettings holds at that
    ''' moment, so no manager state carries over between clicks.
    ''' </summary>
    Private ReadOnly Property SaveManager As UserSettingsSaveManager
        Get
            Return New UserSettingsSaveManager(gUserSettings)
        End Get
    End Property
#End Region

#Region "Export and Restore preferences"
    Private Sub QAbtnExportPreferences_Click() Handles QAbtnExportPreferences.Click
        Try
            ' Nothing is exported unless UpdateUserSettings(False) returns True; exceptions are
            ' logged here and not rethrown.
            If UpdateUserSettings(False) Then
                Me.SaveManager.Export()
            End If

        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Private Sub QAbtnRestorePreferences_Click() Handles QAbtnRestorePreferences.Click
        Try
            ' Only restore the default settings if the user clicks OK
            If iScreen.DMMsgBox("", oDMVBLib.iString(False).DMLoadString(3133, 1), vbOKCancel + vbQuestion, "BelreVo", Nothing, 0UI) = vbOK Then
                ' The backup is taken from gUserSettings before UserSettings is replaced with the
                ' defaults, so the prior settings are written out first.
                BackupUserSettings()
                UserSettings = RestoreDefaultsAndLoadSettings()
                ' bInitialized is cleared before InitializeFields runs again over the restored
                ' UserSettings.
                bInitialized = False
                InitializeFields()
                iScreen.DMMsgBox("", oDMVBLib.iString(False).DMLoadString(3134, 1), vbOKOnly, "BelreVo", Nothing, 0UI)
            End If
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a backup of user settings and stores it in the settings directory
    ''' </summary>
    Private Sub BackupUserSettings()
        ' hh is a 12-hour field, so tt is what separates backups made twelve hours apart; two
        ' backups in the same second produce the same path.
        Dim sTimeStamp = String.Format("{0:yyyy.MM.dd_hh.mm.ss.tt}", Date.Now)
        ' SettingsPath is concatenated with no separator added, so the file sits inside that
        ' folder only if the returned path ends with one.
        Dim filePath = oDMVBLib.iFileLocations(False).SettingsPath(False) & "UserPreferences_" & sTimeStamp & ".xml"
        SaveUserSettings(gUserSettings, filePath)
        iScreen.DMMsgBox("", "Your old settings have been backed up to the following location:" & vbCr & filePath & vbCr & vbCr & "If you would like to restore your old settings and need assistance, please contact your administrator or BelreVo Support.", vbOKOnly, "BelreVo", Nothing, 0UI)
    End Sub
#End Region

#Region "Functions that enable buttons etc."
    Private Sub EnableApply()
        Try
            QAbtnApplyButton.Enabled = True
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each helper returns the items present in the UserSettings collection whose name has no match
    ''' in the matching gUserSettings collection; those three lists are then handed to the database
    ''' save routines.
    ''' </summary>
    Private Sub SaveDeletionsToDatabase()
        Dim deletedStyles = FindDeletedStyles(UserSettings.Styles, gUserSettings.Styles)
        Dim deletedTableStyles = FindDeletedTableOrRowColumnStyles(UserSettings.TableStyles, gUserSettings.TableStyles)
        Dim deletedRowColumnStyles = FindDeletedTableOrRowColumnStyles(UserSettings.RowColumnStyles, gUserSettings.RowColumnStyles)

        SaveDeletedStylesToDatabase(deletedStyles)
        SaveDeletedTableStylesToDatabase(deletedTableStyles)
        SaveDeletedRowColumnStylesToDatabase(deletedRowColumnStyles)
    End Sub

    ''' <summary>
    ''' Styles are matched by FriendlyName; a failure partway through is logged and yields an empty
    ''' list, so nothing is reported deleted.
    ''' </summary>
    Private Function FindDeletedStyles(vOldStyles As cStyles, vNewStyles As cStyles) As List(Of cStyle)
        Try
            Dim deletedStyles As New List(Of cStyle)
            For Each oStyle As cStyle In vOldStyles
                If vNewStyles.Item(oStyle.FriendlyName) Is Nothing Then
                    deletedStyles.Add(oStyle)
                End If
            Next

            Return deletedStyles
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            Return New List(Of cStyle)
        End Try
    End Function

    ''' <summary>
    ''' Table and row/column styles are matched by Name rather than FriendlyName; errors give an
    ''' empty list, as in FindDeletedStyles.
    ''' </summary>
    Private Function FindDeletedTableOrRowColumnStyles(vOldStyles As StyleBaseCollection, vNewStyles As StyleBaseCollection) As List(Of StyleBase)
        Try
            Dim deletedStyles As New List(Of StyleBase)
            For Each Style As StyleBase In vOldStyles
                If vNewStyles.Item(Style.Name) Is Nothing Then
                    deletedStyles.Add(Style)
                End If
            Next

            Return deletedStyles
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            Return New List(Of StyleBase)
        End Try
    End Function

    Private Sub QAtxtIntervalRight_Change() Handles QAtxtIntervalRight.TextChanged
        'This function will ensure that Interval is legal
        'It must be an integer between 0 and 254
        'If screen value is illegal, then set to nearest legal number

        On Error GoTo ErrorHandler

        Dim val As Long
        ' Text that CLng cannot convert, such as "abc", jumps to ErrorHandler; a decimal is
        ' rounded, so "3.6" becomes 4 and "2.5" becomes 2.
        val = CLng(QAtxtIntervalRight.Value)
        'check upper and lower limits
        If val < 0 Then
            IntervalValueRight = 0
        ElseIf val > 254 Then
            IntervalValueRight = 254
        Else
            IntervalValueRight = val
            EnableApply()
            Exit Sub 'value is legal, nothing more to do
        End If

        'Not exited yet, which means value has been corrected; display
        QAtxtIntervalRight.Value = IntervalValueRight
        ' Selecting the whole corrected text lets the user's next keystroke replace it.
        QAtxtIntervalRight.SelStart = 0
        QAtxtIntervalRight.SelLength = Len(QAtxtIntervalRight.Text)
        EnableApply()

        Exit Sub

' Restores the last accepted IntervalValueRight into the box, selects it and still enables Apply.
ErrorHandler:
        'Some other error, but most likely val is not an integer
        QAtxtIntervalRight.Value = IntervalValueRight
        QAtxtIntervalRight.SelStart = 0
        QAtxtIntervalRight.SelLength = Len(QAtxtIntervalRight.Text)
        EnableApply()
    End Sub

    Private Sub QAtxtIntervalDown_Change() Handles QAtxtIntervalDown.TextChanged
        'This function will ensure that Interval is legal
        'It must be an integer between 0 and 254
        'If screen value is illegal, then set to nearest legal number

        On Error GoTo ErrorHandler

        Dim val As Long
        ' Same clamping and fallback rules as the right-interval handler, applied to
        ' IntervalValueDown and its text box.
        val = CLng(QAtxtIntervalDown.Value)
        'check upper and lower limits
        If val < 0 Then
            IntervalValueDown = 0
        ElseIf val > 254 Then
            IntervalValueDown = 254
        Else
            IntervalValueDown = val
            EnableApply()
            Exit Sub 'value is legal, nothing more to do
        End If

        'Not exited yet, which means value has been corrected; display
        QAtxtIntervalDown.Value = IntervalValueDown
        QAtxtIntervalDown.SelStart = 0
        QAtxtIntervalDown.SelLength = Len(QAtxtIntervalDown.Text)
        EnableApply()

        Exit Sub

ErrorHandler:
        'Some other error, but most likely val is not an integer
        QAtxtIntervalDown.Value = IntervalValueDown
        QAtxtIntervalDown.SelStart = 0
        QAtxtIntervalDown.SelLength = Len(QAtxtIntervalDown.Text)
        EnableApply()
    End Sub

    Private Sub ClearStyleFromTableStyle(vStyle As cStyle, vTableStyle As cTableStyle)
        ' Compared by reference with Is, so only slots holding this exact instance are cleared; a
        ' style used in several slots is removed from every one of them.
        If vTableStyle.TopRowStyle Is vStyle Then
            vTableStyle.TopRowStyle = Nothing
        End If
        If vTableStyle.BottomRowStyle Is vStyle Then
            vTableStyle.BottomRowStyle = Nothing
        End If
        If vTableStyle.LeftColumnStyle Is vStyle Then
            vTableStyle.LeftColumnStyle = Nothing
        End If
        If vTableStyle.RightColumnStyle Is vStyle Then
            vTableStyle.RightColumnStyle = Nothing
        End If
        If vTableStyle.InteriorStyle Is vStyle Then
            vTableStyle.InteriorStyle = Nothing
        End If
    End Sub

    Private Shared Function GetTableOrRowColumnStylesFromToggle(vToggle As StyleToggleBase) As StyleBaseCollection
        Return vToggle.Styles
    End Function

    ''' <summary>
    ''' Example: vCount 3 and vColumnLength 10 give (2 * 10) + 1 = 21; vCount 1 gives 1, and so does
    ''' any error.
    ''' </summary>
    Private Function GetOffset(vCount As Integer, vColumnLength As Integer) As Integer
        Try
            Dim YOffSet = ((vCount - 1) * vColumnLength) + 1

            Return If(vCount = 1, 1, YOffSet)
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            Return 1
        End Try
    End Function

    Public Sub SwitchToEveryOtherRowColumnPage()
        ' Selects page index 4 of QAmpgUserSettings and checks QArbtnEveryOtherSC.
        QAmpgUserSettings.Value = 4
        QArbtnEveryOtherSC.IsChecked = True
    End Sub

#End Region

#Region "Preferences Unique to UserSettings"
    ''' <summary>
    ''' These fields are not validated here; any change only enables Apply.
    ''' </summary>
    Private Sub QAtxtQuickMultiplyBy_Change(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles QAtxtQuickMultiplyBy.TextChanged
        EnableApply()
    End Sub
    Private Sub QAtxtQuickDivideBy_Change(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles QAtxtQuickDivideBy.TextChanged
        EnableApply()
    End Sub
    Private Sub QAcmbHistorical_Change() Handles QAcmbHistorical.SelectionChanged
        EnableApply()
    End Sub
    Private Sub QAcmbProjected_Change() Handles QAcmbProjected.SelectionChanged
        EnableApply()
    End Sub

    Private Sub QAckbSumBar_Click() Handles QAchkboxSumBar.Click
        EnableApply()
    End Sub

    ' IncludeTotal updated to GroupRows
    Private Sub QAckbGroupRows_Click() Handles QAchkboxGroupRows.Click
        EnableApply()
    End Sub
#End Region

#Region "Designer Code - largely written as XAML rather than VB"

#End Region

End Class
End Namespace
