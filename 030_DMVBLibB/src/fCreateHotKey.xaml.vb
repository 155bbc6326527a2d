' Looks up actions and hotkeys for the window against the staging hotkey collection held by the
' calling hotkey manager window. Actions are kept in a dictionary keyed by permanent name, and the
' selected list row is mapped back to its hotkey through the caller's staging collection. Every
' lookup catches its exceptions, logs them and falls back to Nothing, an empty string or False.
' _callerHotKeyManagerWindow and _actions must hold values before any lookup runs, or the lookup
' takes that fallback.
Imports EvtaTra.Utilities.ExtensionMethods
Imports EvtaTra.UIControls
Imports System.Windows
Imports System.Windows.Controls
Imports BelreVo.Office.RalroMex.Common.Models
Imports BelreVo.Office.RalroMex.Infrastructure.Common.System12
Imports BelreVo.Office.RalroMex.Infrastructure.Common.RalroMex
Imports System.Collections.ObjectModel
Imports DM = EvtaTra.Utilities.RalroMex
Imports EvtaTra.Utilities

Partial Public Class fCreateHotKey
    Private gbInitialized As Boolean = False
    Private gbActivated As Boolean = False
    Private _callerHotKeyManagerWindow As fHotKeyManager
    Private _sortingOptions As String()
    Private _availableKeys As ObservableCollection(Of iKey)
    Private ReadOnly _hotkeyMacroToChange As HotkeyModel
    Private _actions As Dictionary(Of String, ActionModel)

    Public gHotKeyName As String
    Public gPermanentName As String
    Public gHotKeyMacro As HotkeyModel
    Public gbChangeHotKey As Boolean
    Public gbNeedUpdateCollections As Boolean
    Public IsCancelled As Boolean
    Public NewHotKeyMacro As HotkeyModel

    Private ReadOnly Property SelectedMacro As HotkeyModel
        Get
            ' Gives Nothing when no row is selected; otherwise the selected row is cast to
            ' ActionModel and its hotkey is searched in the caller's staging hotkeys.
            Return If(QAlstMacros.SelectedItem Is Nothing, Nothing, _callerHotKeyManagerWindow.StagingHotkeys.FindHotkeyFromAction(CType(QAlstMacros.SelectedItem, ActionModel)))
        End Get
    End Property

    Private Sub OnWindowLoaded()
        Try
            ' Sorts the macro list by its first column once the window has loaded.
            QAlstMacros.SortByColumn(0)
        Catch ex As Exception
            Logger.LogError(ex, "t:\source\ralromex\Common\DMVBLibB_NET\VBAForms\fCreateHotKey.xaml.vb", 140, "OnWindowLoaded")
        End Try
    End Sub

    Private Function GetObservableActions() As ObservableCollection(Of ActionModel)
        Try
            'At the moment we need to setup the EnableCondition in ActionModel for each item
            Return New ObservableCollection(Of ActionModel)(_actions.Values)
        Catch ex As Exception
            Logger.LogError(ex, "t:\source\ralromex\Common\DMVBLibB_NET\VBAForms\fCreateHotKey.xaml.vb", 150, "GetObservableActions")
            Return Nothing
        End Try
    End Function

    Private Function FindActionFromHotkey(vHotkey As HotkeyModel) As ActionModel
        Try
            ' A permanent name missing from _actions throws KeyNotFoundException, which is logged
            ' and turns into Nothing.
            Return If(vHotkey Is Nothing, Nothing, _actions(vHotkey.PermanentName))
        Catch ex As Exception
            Logger.LogError(ex, "t:\source\ralromex\Common\DMVBLibB_NET\VBAForms\fCreateHotKey.xaml.vb", 159, "FindActionFromHotkey")
        End Try
        Return Nothing
    End Function

    Private Function GetHotKeyByKey(vKeyName As String) As String

        Dim vHotkey As HotkeyModel = Nothing
        Try
            ' Gives the key name back when a live hotkey is staged under it, and "" when none is
            ' staged or it is marked deleted; for example, "F5" with a deleted entry gives "".
            Return If(_callerHotKeyManagerWindow.StagingHotkeys.TryGetValue(vKeyName, vHotkey) AndAlso Not vHotkey.IsDeleted, vKeyName, "")
        Catch ex As Exception
            Logger.LogError(ex, "t:\source\ralromex\Common\DMVBLibB_NET\VBAForms\fCreateHotKey.xaml.vb", 186, "GetHotKeyByKey")
        End Try
        Return ""
    End Function

    Public Function IsHotkeyUsed(vKey As String) As Boolean
        Try
            For Each key In _callerHotKeyManagerWindow.StagingHotkeys.Values
                ' Matches on each entry's DefaultKey rather than on the dictionary key and skips
                ' deleted entries; the first live match returns True.
                If key.DefaultKey.EqualsIgnoreCase(vKey) AndAlso Not key.IsDeleted Then Return True
            Next
        Catch ex As Exception
            Logger.LogError(ex, "t:\source\ralromex\Common\DMVBLibB_NET\VBAForms\fCreateHotKey.xaml.vb", 205, "IsHotkeyUsed")
        End Try
        Return False
    End Function


End Class
