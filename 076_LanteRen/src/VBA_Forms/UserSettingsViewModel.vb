Imports BelreVo.Office.Productivity.Core.ViewModels
Imports BelreVo.Office.Productivity.Core.Mvvm
Imports System.Threading.Tasks

Namespace VBA_Forms
''' <summary>
''' View model for the UserSettingsPage
''' </summary>
''' <remarks></remarks>
Public Class UserSettingsViewModel
    Inherits ObservableObject

    Public Sub New(sharePointOnlineSettingsViewModel As SharePointOnlineSettingsViewModel)
        Me.SharePointOnlineViewModel = sharePointOnlineSettingsViewModel
    End Sub


    ''' <summary>
    ''' Sets up this instance
    ''' </summary>
    ''' <remarks></remarks>
    Public Async Function InitAsync() As Task
        ' The SharePoint Online settings are loaded once this task completes.
        Await SharePointOnlineViewModel.InitAsync()
    End Function

    ''' <summary>
    ''' Gets the SharePointOnlineViewModel
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property SharePointOnlineViewModel() As SharePointOnlineSettingsViewModel

    ''' <summary>
    ''' The window's settings (mConst's names) with the values the user gave them.
    ''' </summary>
    Public ReadOnly Property Settings As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Submits the changes.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SubmitChanges()
        ' The window's settings are written through mPL, where the add-in reads them.
        For Each lSetting In Settings
            mPL.WriteSetting(lSetting.Key, lSetting.Value)
        Next
        SharePointOnlineViewModel.StoreSettings()
    End Sub

    ''' <summary>
    ''' Drops the user's values of these settings, so each reader's own default applies again.
    ''' </summary>
    Public Sub RestoreDefaults(vNames As IEnumerable(Of String))
        For Each lName In vNames
            Settings.Remove(lName)
            mPL.WriteSetting(lName, "")
        Next
    End Sub
End Class
End Namespace
