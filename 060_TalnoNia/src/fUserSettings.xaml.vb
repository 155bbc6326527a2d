Imports System.ComponentModel
Imports EvtaTra.UIControls.VBCompatibleControls
Imports Microsoft.Win32

Partial Public Class fUserSettings
    Inherits DMVBLibB.ValidSettingCompatibleWindow

    ''' <summary>
    ''' Stays False until LoadSettings has filled every control, so the selection-change handlers
    ''' and SettingChanged ignore events raised while saved values are being shown; nothing here
    ''' sets it back to False.
    ''' </summary>
    Dim gEvents As Boolean

    ''' <summary>
    ''' These four names are both the items shown in the sizing-units list and the cases
    ''' PointsPerUnit matches, and the selected name is what gets stored, so renaming one changes
    ''' the saved value and its conversion.
    ''' </summary>
    Const dmPoints As String = "points"
    Const dmMillimeters As String = "millimeters"
    Const dmCentimeters As String = "centimeters"
    Const dmInches As String = "inches"


    Public Sub New(parentHWnd As IntPtr)
        ' Visual Basic requires the base constructor call to come first.
        MyBase.New(parentHWnd)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Caption = "User Settings"

        ' Handlers are attached only after InitializeComponent, which assigns the named control
        ' fields; attaching them earlier would dereference Nothing and throw.
        AddHandler QArbtnAlways.Click, AddressOf QArbtnAlways_Click
        AddHandler QArbtnNever.Click, AddressOf QArbtnNever_Click
        AddHandler QArbtnPrompt.Click, AddressOf QArbtnPrompt_Click
        ' Any selection made while the XAML loads happens before these handlers exist, so they
        ' never see it.
        AddHandler QAcmbLowestFont.SelectionChanged, AddressOf QAcmbLowestFont_Change
        AddHandler QAcmbHighestFont.SelectionChanged, AddressOf QAcmbHighestFont_Change
        AddHandler QAchkboxSyncWkbTemplate.Click, AddressOf QAchkboxSyncWkbTemplate_Click
        AddHandler QAchkboxSyncWksTemplate.Click, AddressOf QAchkboxSyncWksTemplate_Click
        AddHandler QAcmbSizingUnits.SelectionChanged, AddressOf QAcmbSizingUnits_Change
        AddHandler QAbtnHelp.Click, AddressOf QAbtnHelp_Click
        AddHandler QAbtnOK.Click, AddressOf QAbtnOK_Click
        AddHandler QAbtnCancel.Click, AddressOf QAbtnCancel_Click
        AddHandler QAbtnApply.Click, AddressOf QAbtnApply_Click
        ' LoadSettings runs after the handlers are attached, so the selections it makes do raise
        ' SelectionChanged, but gEvents is still False then and those events change nothing.
        LoadSettings()
    End Sub


    ''' <summary>
    ''' These key names are joined to dmCompany in ReadSetting and WriteSetting, so renaming one
    ''' leaves values saved under the old name unread.
    ''' </summary>
    Const dmRegActivateTargetApp As String = "ActivateTargetApp"
    Const dmRegSyncWkbTemplate As String = "SyncWkbTemplate"
    Const dmRegSyncWksTemplate As String = "SyncWksTemplate"

    ''' <summary>
    ''' Settings are kept by the add-in's settings manager under the company's prefix.
    ''' </summary>
    Friend Shared Function ReadSetting(vName As String, vDefault As Object) As Object
        ' Stays Nothing if the settings manager finds nothing or throws, which makes the function
        ' fall back to vDefault.
        Dim vValue As Object = Nothing
        Try
            ' The key is dmCompany, a dot and the name, and WriteSetting builds it the same way,
            ' so any value written can be read back.
            mDOM.SettingsMgr.GetSetting(dmCompany & "." & vName, vValue)
        Catch ex As Exception
            ' A read failure is only logged, so the dialog still opens and shows the defaults
            ' instead.
            EvtaTra.Utilities.Logger.LogWarning("Setting " & vName & " not read: " & ex.Message)
        End Try
        ' A value that converts to an empty string also counts as missing; for example, an empty
        ' stored export height gives back the default "".
        Return If(vValue Is Nothing OrElse CStr(vValue) = "", vDefault, vValue)
    End Function

    Friend Shared Sub WriteSetting(vName As String, vValue As Object)
        ' Unlike ReadSetting, this does not catch errors, so a failed write reaches the caller.
        mDOM.SettingsMgr.SetSetting(dmCompany & "." & vName, vValue)
    End Sub

    ''' <summary>
    ''' Fills the lists and shows the saved settings; the handlers act only after this.
    ''' </summary>
    Private Sub LoadSettings()
        ' Sizes 6 to 28 inclusive give 23 Integer items per list, and a stored size outside that
        ' range matches no item and leaves the list without a selection.
        For vSize As Integer = 6 To 28
            QAcmbLowestFont.Items.Add(vSize)
            QAcmbHighestFont.Items.Add(vSize)
        Next
        For Each vUnit In {dmPoints, dmMillimeters, dmCentimeters, dmInches}
            QAcmbSizingUnits.Items.Add(vUnit)
        Next
        QAchkboxNameRangeOnExport.IsChecked = CBool(ReadSetting(dmRegNameRangeOnExport, False))
        ' A stored word other than the three below leaves none of the activation buttons checked.
        Dim vActivate As String = CStr(ReadSetting(dmRegActivateTargetApp, "Prompt"))
        QArbtnAlways.IsChecked = (vActivate = "Always")
        QArbtnNever.IsChecked = (vActivate = "Never")
        QArbtnPrompt.IsChecked = (vActivate = "Prompt")
        QAchkboxResolvePath.IsChecked = CBool(ReadSetting(dmRegResolvePathConflict, True))
        QAchkboxResolveAddr.IsChecked = CBool(ReadSetting(dmRegResolveByAddress, True))
        QAchkboxResolveNextVers.IsChecked = CBool(ReadSetting(dmRegResolveVersion, False))
        QAchkboxAutoResizeChart.IsChecked = CBool(ReadSetting(dmRegResizeChartOnExport, False))
        QAcmbLowestFont.SelectedItem = CInt(ReadSetting(dmRegChartLowestFontSize, 8))
        QAcmbHighestFont.SelectedItem = CInt(ReadSetting(dmRegChartHighestFontSize, 14))
        QAchkboxStretchBottomLegend.IsChecked = CBool(ReadSetting(dmRegStretchBottomLegend, False))
        QAchkboxAdjustYOnImport.IsChecked = CBool(ReadSetting(dmRegAdjustYAxisOnImport, False))
        QAchkboxRescalePictureWidth.IsChecked = CBool(ReadSetting(dmRegRescalePictureWidth, False))
        QAchkboxRescalePictureHeight.IsChecked = CBool(ReadSetting(dmRegRescalePictureHeight, False))
        QAchkboxSyncWkbTemplate.IsChecked = CBool(ReadSetting(dmRegSyncWkbTemplate, False))
        QAchkboxSyncWksTemplate.IsChecked = CBool(ReadSetting(dmRegSyncWksTemplate, False))
        ' Sizing is stored as a code: 0 for automatic, 1 for specified size, 2 for prompt,
        ' mirrored in SaveSettings.
        Dim vSizing As Integer = CInt(ReadSetting(dmRegExportSizing, 0))
        QArbtnSizingAuto.IsChecked = (vSizing = 0)
        QArbtnSizingSpec.IsChecked = (vSizing = 1)
        QArbtnSpecPrompt.IsChecked = (vSizing = 2)
        ' Height and width are kept as text, so whatever was typed is restored exactly, numeric or
        ' not.
        QAtxtSizingHeight.Text = CStr(ReadSetting(dmRegExportHeight, ""))
        QAtxtSizingWidth.Text = CStr(ReadSetting(dmRegExportWidth, ""))
        QAcmbSizingUnits.SelectedItem = CStr(ReadSetting(dmRegExportUnits, dmPoints))
        ' The controls now match what is stored, so Apply starts disabled, and gEvents is set only
        ' after every control is filled.
        QAbtnApply.IsEnabled = False
        gEvents = True
    End Sub

    Private Sub SaveSettings()
        WriteSetting(dmRegNameRangeOnExport, QAchkboxNameRangeOnExport.IsChecked.GetValueOrDefault())
        ' An unset Always or Never counts as not checked, so one of the three words is always
        ' written, and "Prompt" is written even if no button is checked.
        WriteSetting(dmRegActivateTargetApp, If(QArbtnAlways.IsChecked, "Always", If(QArbtnNever.IsChecked, "Never", "Prompt")))
        WriteSetting(dmRegResolvePathConflict, QAchkboxResolvePath.IsChecked.GetValueOrDefault())
        WriteSetting(dmRegResolveByAddress, QAchkboxResolveAddr.IsChecked.GetValueOrDefault())
        WriteSetting(dmRegResolveVersion, QAchkboxResolveNextVers.IsChecked.GetValueOrDefault())
        WriteSetting(dmRegResizeChartOnExport, QAchkboxAutoResizeChart.IsChecked.GetValueOrDefault())
        ' The selected item is written as it stands, an Integer, or Nothing when neither list has
        ' a selection.
        WriteSetting(dmRegChartLowestFontSize, QAcmbLowestFont.SelectedItem)
        WriteSetting(dmRegChartHighestFontSize, QAcmbHighestFont.SelectedItem)
        WriteSetting(dmRegStretchBottomLegend, QAchkboxStretchBottomLegend.IsChecked.GetValueOrDefault())
        WriteSetting(dmRegAdjustYAxisOnImport, QAchkboxAdjustYOnImport.IsChecked.GetValueOrDefault())
        WriteSetting(dmRegRescalePictureWidth, QAchkboxRescalePictureWidth.IsChecked.GetValueOrDefault())
        WriteSetting(dmRegRescalePictureHeight, QAchkboxRescalePictureHeight.IsChecked.GetValueOrDefault())
        WriteSetting(dmRegSyncWkbTemplate, QAchkboxSyncWkbTemplate.IsChecked.GetValueOrDefault())
        WriteSetting(dmRegSyncWksTemplate, QAchkboxSyncWksTemplate.IsChecked.GetValueOrDefault())
        ' Any state other than specified or prompt, including no checked button, is saved as 0.
        WriteSetting(dmRegExportSizing, If(QArbtnSizingSpec.IsChecked, 1, If(QArbtnSpecPrompt.IsChecked, 2, 0)))
        WriteSetting(dmRegExportHeight, QAtxtSizingHeight.Text)
        WriteSetting(dmRegExportWidth, QAtxtSizingWidth.Text)
        WriteSetting(dmRegExportUnits, QAcmbSizingUnits.SelectedItem)
        ' Apply stays disabled after a save until SettingChanged runs again.
        QAbtnApply.IsEnabled = False
    End Sub

    Private Sub SettingChanged()
        ' Apply turns on only after loading has finished, which keeps it off while saved values
        ' are being shown.
        If gEvents Then QAbtnApply.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Radio and checkbox handlers only mark a change, and the values are read from the controls
    ''' when SaveSettings runs.
    ''' </summary>
    Private Sub QArbtnAlways_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        SettingChanged()
    End Sub

    Private Sub QArbtnNever_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        SettingChanged()
    End Sub

    Private Sub QArbtnPrompt_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        SettingChanged()
    End Sub

    ''' <summary>
    ''' The lowest chart font size never rises above the highest, nor the highest below the lowest.
    ''' </summary>
    Private Sub QAcmbLowestFont_Change(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If Not gEvents Then Exit Sub
        ' For example, choosing 16 while the highest is 12 raises the highest to 16; that change
        ' calls the other handler, which finds 16 is not below 16 and stops.
        If CInt(QAcmbLowestFont.SelectedItem) > CInt(QAcmbHighestFont.SelectedItem) Then QAcmbHighestFont.SelectedItem = QAcmbLowestFont.SelectedItem
        SettingChanged()
    End Sub

    Private Sub QAcmbHighestFont_Change(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If Not gEvents Then Exit Sub
        ' This mirrors the lowest-size rule, so after either handler lowest is never greater than
        ' highest.
        If CInt(QAcmbHighestFont.SelectedItem) < CInt(QAcmbLowestFont.SelectedItem) Then QAcmbLowestFont.SelectedItem = QAcmbHighestFont.SelectedItem
        SettingChanged()
    End Sub

    Private Sub QAchkboxSyncWkbTemplate_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        SettingChanged()
    End Sub

    Private Sub QAchkboxSyncWksTemplate_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        SettingChanged()
    End Sub

    ''' <summary>
    ''' The height and width are shown again in the newly chosen unit.
    ''' </summary>
    Private Sub QAcmbSizingUnits_Change(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Nothing is converted while loading, or when the change lacks an old or a new unit,
        ' because both factors are needed.
        If Not gEvents OrElse e.RemovedItems.Count = 0 OrElse e.AddedItems.Count = 0 Then Exit Sub
        Dim vFrom As Double = PointsPerUnit(CStr(e.RemovedItems(0)))
        Dim vTo As Double = PointsPerUnit(CStr(e.AddedItems(0)))
        For Each vBox In {QAtxtSizingHeight, QAtxtSizingWidth}
            ' For example, 2 in inches becomes centimeters as 2 * 72 / (72 / 2.54) = 5.08; text
            ' that is not numeric is left unchanged, and the rounding to 2 places can drift over
            ' repeated switches.
            If IsNumeric(vBox.Text) Then vBox.Text = CStr(Math.Round(CDbl(vBox.Text) * vFrom / vTo, 2))
        Next
        SettingChanged()
    End Sub

    ''' <summary>
    ''' Returns how many points make one of the given unit, and any name other than the three
    ''' listed, including "points", gives 1.
    ''' </summary>
    Public Shared Function PointsPerUnit(vUnit As String) As Double
        Select Case vUnit
            Case dmMillimeters : Return 72 / 25.4
            Case dmCentimeters : Return 72 / 2.54
            Case dmInches : Return 72
            Case Else : Return 1
        End Select
    End Function

    Private Sub QAbtnHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Only a message naming the help topic is shown; no help window is opened.
        DMVBLibB.iScreen.DMMsgBox("", "See the topic '" & rensaLorOnlineHelpTopicSettings & "' in the " & dmProductFullName & " online help.", MsgBoxStyle.Information, dmPlainCaption())
    End Sub

    Private Sub QAbtnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        SaveSettings()
        ' Saves before closing, whereas Cancel closes without saving, but anything already written
        ' by Apply stays stored.
        Me.Close()
    End Sub

    Private Sub QAbtnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub QAbtnApply_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Saves while leaving the dialog open, and SaveSettings disables Apply again.
        SaveSettings()
    End Sub

End Class
