Option Explicit On
Option Strict On

Imports System.IO
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports EvtaTra
Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.Utilities
Imports EvtaTra.Utilities.ExtensionMethods
Imports DMUtilities

Partial Public Class fHotKeyManager
    Inherits ValidSettingCompatibleWindow

#Region "Properties"

    Public DefaultHotkeys As HotkeyCollection
    Public StagingHotkeys As HotkeyCollection
    Public AvailableHotkeys As ObjectModel.ObservableCollection(Of HotkeyModel)

    Private _saveManager As HotKeySaveManager

    ''' <summary>
    ''' ReadOnly, so it can only be assigned in a constructor or initializer. gCurrentRegion is
    ''' the value passed when defaults are restored.
    ''' </summary>
    Private ReadOnly gOriginalRegion As String
    Private gCurrentRegion As String

    Private gDisableHotkeys As Boolean
    Private _originalDisableHotkeys As Boolean

    ''' <summary>
    ''' Set only when defaults are restored, and read once when the window closes.
    ''' </summary>
    Dim _keyReloadNeeded As Boolean

#End Region

#Region "Constants"

    Const gMacroWithActionIDVersion = "3.0"

#End Region

    ''' <summary>
    ''' Created on first access and reused for the life of the window.
    ''' </summary>
    Public ReadOnly Property SaveManagerInstance As HotKeySaveManager
        Get
            If _saveManager Is Nothing Then
                _saveManager = New HotKeySaveManager()
            End If
            Return _saveManager
        End Get
    End Property

    Private Sub DisabledHotkeyCheckbox()
        Try
            gDisableHotkeys = mDOM.DisableHotkeys
            QAchkboxDisable.Value = gDisableHotkeys

            ' Only the five editing buttons are disabled when locked. Display, Set Region, OK
            ' and Cancel stay usable.
            If gDisableHotkeys Then
                Caption = Caption & " (LOCKED)"
                ToggleDisableButtons(False)
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Sub PopulateHotkeysObservableAndBindToView()
        Try
            ' The observable collection is a snapshot of the current values. Later changes to
            ' StagingHotkeys show only after this runs again.
            AvailableHotkeys = New ObjectModel.ObservableCollection(Of HotkeyModel)(StagingHotkeys.Values())
            QAlstHotKeys.ItemsSource = AvailableHotkeys
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Sub LoadUIHotkeyData()
        Try
            StagingHotkeys = New HotkeyCollection()
            PopulateHotkeysObservableAndBindToView()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Sub OnWindowLoaded(vSender As Object, vEventArgs As RoutedEventArgs)
        ' Column 0 is the Action column, so the list opens sorted by description once it has
        ' been bound.
        QAlstHotKeys.SortByColumn(0)
    End Sub

    Private Sub FormClosing(sender As Object, e As ComponentModel.CancelEventArgs)
        ' Ensure that the hot key handler reloads it keys if the hot key list changes.
        ' Otherwise, the handler will reload its hot keys each time it's asked for one, which 
        ' is bad for performance.
        ' Another option would be to put a monitor on the hot key database and only reload 
        ' if the size of the database changes, but we'd need a way to turn off the monitor.
        Try

            If _keyReloadNeeded Then iVBLibPublic.ReloadHotKeyEngine()

        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Sub QAbtnExportHotKeys_Click() Handles QAbtnExportHotKeys.Click
        Try
            SaveManagerInstance.Export()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Public Sub MarkHotkeyAsChangedIfNeeded(vHotkey As HotkeyModel, vCollection As Dictionary(Of String, HotkeyModel))
        Try
            ' This logic is on the order of O(N^2).
            ' Since changes are relatively rare and the number of hot keys 
            ' is reasonably small, I don't think that it will be a problem
            ' but if it turns out to be one, then we can look for a
            ' better way to do it.
            For Each lNewHotkey In vCollection.Values
                ' The match ignores case. Flags are only ever set here, never cleared, and if
                ' nothing matches neither hot key is marked.
                If lNewHotkey.PermanentName.EqualsIgnoreCase(vHotkey.PermanentName) Then
                    lNewHotkey.HasChanged = True
                    vHotkey.HasChanged = True
                End If
            Next

        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ' This function should go away as part of the refactoring that will bring
    ' out the VBHotkey .NET engine.
    Public Shared Function SaveHotkeysXML(vFileFullName As String) As Boolean

        ' Any failing step jumps to the label, logs, and reports False to the caller.
        On Error GoTo please_dont_fire_us
        Dim ldIDMState As New iDMState

        ' Build, Dump and ClearAll must run in this order. The shared XML object is emptied
        ' after the file is written, or on failure, so the next load or save starts clean.
        BuildHotkeyXML()
        mDOM.oXML.Dump(vFileFullName)
        mDOM.oXML.ClearAll()

        ldIDMState?.Dispose()

        Return True

please_dont_fire_us:
        Logger.LogError(Err.Description)
        mDOM.oXML.ClearAll()
        ldIDMState?.Dispose()
        Return False

    End Function

    ' This function to be refactored or eliminated with the .NET hot key overhaul.
    ' It should NOT be externalized from this class.
    Private Function LoadHotkeysXML(vFileFullName As String) As HotkeyCollection

        Dim lIDMState As iDMState = Nothing

        Try
            lIDMState = New iDMState

            'Reset xml file settings as it's currently empty for hotkeys
            mDOM.oXML.ClearAll()

            Dim lHotkeys = CreateCaseInsensitiveDictionary(Of HotkeyModel)()

            ' Check for badly formatted xml hotkey files.  This test should
            ' probably be externalized to more formally check 
            ' for xml integrity in other high level XML
            ' handling (like save, load, and import).  The big credit
            ' card component should probably be an ancillary object of
            ' of the XML object or a class of its own.
            If mDOM.oXML.GetTopXMLNode(vFileFullName, "", "HOTKEY-FILE-KEY-PLACEHOLDER", False, "BelreVo") Is Nothing Then
                ' Throwing here goes to the Catch, which logs and returns Nothing without
                ' showing the invalid-file message below.
                Throw New ApplicationException("oXML.GetTopXMLNode failed")
            End If

            If ImportHotkeysFromXml(lHotkeys) Then
                Return New HotkeyCollection(lHotkeys)
            End If

            iScreen.DMMsgBox("",
                             "You have selected an invalid or improperly formatted Hot Key settings file.  Please select another file.",
                             MsgBoxStyle.Exclamation,
                             "BelreVo",
                             Nothing,
                             0UI)

            Return Nothing

        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        Finally
            ' This runs on every path, including the early Returns above.
            lIDMState?.Dispose()
        End Try

    End Function

    Private Function ImportHotkeysFromXml(vHotkeys As Dictionary(Of String, HotkeyModel)) As Boolean
        Dim lHotkey As HotkeyModel
        Dim lHotKeySymbol As String
        Dim lActionName As String

        Try

            mDOM.oXML.WNode("HotKeys", Nothing, False)
            mDOM.oXML.gNodes("HotKey", Nothing)

            If vHotkeys Is Nothing Then
                Logger.LogError("No Hot Keys dictionary was passed in.")
                Return False
            End If

            Dim lActions = HotkeyData.Actions

            ' With no HotKey nodes the range is 0 To -1, so nothing is added and True is still
            ' returned as an empty result.
            For index = 0 To mDOM.oXML.oNodes.Count - 1

                mDOM.oXML.oNode = mDOM.oXML.oNodes(index)

                ' The name is translated before the lookup, so the actions table must be keyed
                ' by the translated form.
                lActionName = iString.TranslateIntoSymbol(mDOM.oXML.GAttr("Name", Nothing))

                ' hot keys that were defined to modify the FDSDragDrop responders
                ' are no longer defined, so we should just silently ignore them 
                ' when we throw away an old hot key definition file.
                Dim lAction As ActionModel
                If Not lActions.TryGetValue(lActionName, lAction) Then
                    If Not lActionName.EqualsIgnoreCase("RefreshSelectedFDS") Then
                        Logger.LogError("The following action doesn't exist: " & lActionName)
                    End If
                    Continue For
                End If

                lHotkey = New HotkeyModel(lAction)

                If Not lHotkey Is Nothing Then

                    lHotKeySymbol = iString.TranslateIntoSymbol(mDOM.oXML.GAttr("HotKey", Nothing))
                    ' Default and current key both come from the file, so an imported entry
                    ' starts out matching its own default.
                    lHotkey.DefaultKey = lHotKeySymbol
                    lHotkey.HotKey = lHotKeySymbol

                    ' Add throws on a repeated key symbol. The Catch below then returns False,
                    ' so one duplicated key rejects the whole file rather than just that
                    ' entry.
                    vHotkeys.Add(lHotKeySymbol, lHotkey)
                    lHotkey = Nothing

                End If

            Next

            Return True

        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try

    End Function

    Private Sub RestoreDefaultsAndPrepareDefaultHotkeys() Handles QAbtnDefaults.Click
        Try
            ' The flag is set before the restore is attempted, so the engine still reloads on
            ' close even if RestoreDefaults throws.
            _keyReloadNeeded = True

            HotkeyData.RestoreDefaults(gCurrentRegion)
            DefaultHotkeys = New HotkeyCollection

        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Sub QAlstHotKeys_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles QAlstHotKeys.SelectionChanged
        UpdateSelectedItemEnableState()
    End Sub

    Private Sub QAchkboxDisable_Changed(sender As Object, e As RoutedEventArgs) Handles QAchkboxDisable.Changed
        gDisableHotkeys = QAchkboxDisable.IsChecked.Value
        ToggleDisableButtons(Not QAchkboxDisable.Value)
        UpdateSelectedItemEnableState()
    End Sub

    Private Sub ToggleDisableButtons(vValue As Boolean)
        Try
            QAbtnAdd.Enabled = vValue
            QAbtnImportHotKeys.Enabled = vValue
            QAbtnExportHotKeys.Enabled = vValue
            QAbtnClear.Enabled = vValue
            QAbtnDefaults.Enabled = vValue

        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Sub DisplayPrintView() Handles QAbtnDisplay.Click
        QAbtnOk_Click()
        iVBLibPublic.DisplayHotKeyPrint()
    End Sub


    ''' <summary>
    ''' Shows the hot keys of the user's region as the settings hold them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        gOriginalRegion = HotkeyData.Region
        gCurrentRegion = gOriginalRegion
        DefaultHotkeys = New HotkeyCollection()
        LoadUIHotkeyData()
        DisabledHotkeyCheckbox()
        _originalDisableHotkeys = gDisableHotkeys
        UpdateSelectedItemEnableState()
        AddHandler Loaded, AddressOf OnWindowLoaded
        AddHandler Closing, AddressOf FormClosing
    End Sub

    Private Shared Function CreateCaseInsensitiveDictionary(Of T)() As Dictionary(Of String, T)
        Return New Dictionary(Of String, T)(StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A hot key can be added for the selected action unless the hot keys are locked.
    ''' </summary>
    Private Sub UpdateSelectedItemEnableState()
        QAbtnAdd.Enabled = Not gDisableHotkeys AndAlso QAlstHotKeys.SelectedItem IsNot Nothing
    End Sub

    ''' <summary>
    ''' Saves the changed mappings and the lock, then closes.
    ''' </summary>
    Private Sub QAbtnOk_Click() Handles QAbtnOk.Click
        Try
            StagingHotkeys.CalculateDifferences(DefaultHotkeys)
            HotkeyData.SaveChangedMappings(StagingHotkeys)
            If gDisableHotkeys <> _originalDisableHotkeys Then HotkeyData.SaveDisableHotkeysState(gDisableHotkeys)
            _keyReloadNeeded = True
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        Close()
    End Sub

    ''' <summary>
    ''' The hot key file: a BelreVo Data root holding HotKeys, one HotKey (Name: the action,
    ''' HotKey: the key) per hot key that isn't deleted, as LoadHotkeysXML reads it.
    ''' </summary>
    Private Shared Sub BuildHotkeyXML()
        mDOM.oXML.ClearAll()
        mDOM.oXML.DMHeader(mConst.dmProductNamesHotKeys, "", gMacroWithActionIDVersion)
        mDOM.oXML.OElem("HotKeys")
        For Each lHotkey In New HotkeyCollection().Values
            If lHotkey.IsDeleted Then Continue For
            mDOM.oXML.OElem("HotKey")
            mDOM.oXML.Attr("Name", lHotkey.PermanentName)
            mDOM.oXML.Attr("HotKey", lHotkey.HotKey)
            mDOM.oXML.CElem("HotKey")
        Next
        mDOM.oXML.CElem("HotKeys")
    End Sub
End Class
