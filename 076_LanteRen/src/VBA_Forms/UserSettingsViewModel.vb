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
    ''' Submits the changes.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SubmitChanges()
        ' Only the SharePoint Online settings are stored, as that is the only section this model
        ' holds.
        SharePointOnlineViewModel.StoreSettings()
    End Sub
End Class
End Namespace
