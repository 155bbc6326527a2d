' Backs the PowerPoint settings dialog. It holds the folder that template updates come from and
' lets the user change it by browsing this device or SharePoint Online from a split-button menu.
' Each menu item's command calls BrowseSharePointOnline or BrowseLocalDrive, and both go through
' BrowseFolder, which runs one of two prompt delegates fixed in the constructor. By default those
' delegates are the library folder pickers. InitAsync and StoreSettings pass through to the
' SharePoint settings view model, and Dispose releases the browse-files model this class creates.
Imports BrataRex
Imports BrataRex.SplitButton
Imports DMLinkLib.BrowseFiles
Imports DMPresLinkPPT.TemplateManagers.TemplatePromptSetting
Imports DMUtilities
Imports BelreVo.Office.Productivity.Core.Mvvm
Imports BelreVo.Office.Productivity.Core.ViewModels

Namespace DMPresLinkPPT.VBAForms
    Partial Public Class PptSettingsViewModel : Inherits ObservableObject : Implements IDisposable
        Private ReadOnly _parentWindowHandle As IntPtr
        ''' <summary>
        ''' Each delegate takes the current folder as its starting point and returns the chosen
        ''' folder, or an empty value when nothing was picked.
        ''' </summary>
        Private ReadOnly _getLocalPathAction As Func(Of String, String)
        Private ReadOnly _getSharePointUrlAction As Func(Of String, String)

        Private _SharePointOnlineViewModel As SharePointOnlineSettingsViewModel
        Public ReadOnly Property SharePointOnlineViewModel As SharePointOnlineSettingsViewModel
            Get
                Return _SharePointOnlineViewModel
            End Get
        End Property

        Private ReadOnly _browseFilesViewModel As BrowseFilesViewModel
        Public ReadOnly Property BrowseFilesViewModel As BrowseFilesViewModel
            Get
                Return _browseFilesViewModel
            End Get
        End Property

        Public ReadOnly Property SplitButtonViewModel As SplitButtonViewModel
            Get
                ' This is the same instance as BrowseFilesViewModel, exposed through its
                ' split-button type.
                Return _browseFilesViewModel
            End Get
        End Property

        Public Sub New(sharePointOnlineSettingsViewModel As SharePointOnlineSettingsViewModel, parentWindowHandle As IntPtr, Optional getLocalPathAction As Func(Of String, String) = Nothing, Optional getSharePointUrlAction As Func(Of String, String) = Nothing)
            _SharePointOnlineViewModel = sharePointOnlineSettingsViewModel
            ' When a delegate is omitted, the matching private prompt is used, so either picker
            ' can be replaced without touching BrowseFolder.
            If getLocalPathAction Is Nothing Then
                _getLocalPathAction = AddressOf GetLocalPath
            Else
                _getLocalPathAction = getLocalPathAction
            End If
            If getSharePointUrlAction Is Nothing Then
                _getSharePointUrlAction = AddressOf GetSharePointUrl
            Else
                _getSharePointUrlAction = getSharePointUrlAction
            End If
            _parentWindowHandle = parentWindowHandle
            ' Each browse option maps to a menu item whose RelayCommand, built with no can-execute
            ' check, calls the matching Browse method. Both items carry the caption "Change" and
            ' an icon from the BrataRex resources.
            _browseFilesViewModel = New BrowseFilesViewModel(New Dictionary(Of BrowseOption, MenuItemDataModel) From {
                {BrowseOption.SharePointOnline, New BrowseCloudMenuItemDataModel(New DMUtilities.RelayCommand(AddressOf BrowseSharePointOnline, Nothing), "Change", "Browse SharePoint Online", BrowseOption.SharePointOnline, "pack://application:,,,/BrataRex;component/Resources/Images/cloud.png")},
                {BrowseOption.LocalDrive, New BrowseDeviceMenuItemDataModel(New DMUtilities.RelayCommand(AddressOf BrowseLocalDrive, Nothing), "Change", "Browse This Device", BrowseOption.LocalDrive, "pack://application:,,,/BrataRex;component/Resources/Images/device.png")}
            }, True)
        End Sub

        Private _rootPathUpdates As String
        Public Property RootPathUpdates As String
            Get
                Return _rootPathUpdates
            End Get
            Set(value As String)
                _rootPathUpdates = value
                ' The change notification is raised on every assignment, even when the value is
                ' unchanged.
                OnPropertyChanged("RootPathUpdates")
            End Set
        End Property

        Public Async Function InitAsync() As Task
            Await SharePointOnlineViewModel.InitAsync()
        End Function

        Public Sub BrowseSharePointOnline()
            BrowseFolder(BrowseOption.SharePointOnline)
        End Sub

        Public Sub BrowseLocalDrive()
            BrowseFolder(BrowseOption.LocalDrive)
        End Sub

        Public Sub StoreSettings()
            ' Only the SharePoint model's settings are stored here; this method does not write
            ' RootPathUpdates anywhere.
            SharePointOnlineViewModel.StoreSettings()
        End Sub

        ''' <summary>
        ''' Asks for the folder the templates' updates come from (on this device or in SharePoint
        ''' Online), starting at the present one; a folder chosen becomes RootPathUpdates.
        ''' </summary>
        Private Sub BrowseFolder(vOption As BrowseOption)
            ' For example, with RootPathUpdates set to "C:\Templates" and the LocalDrive option,
            ' the local picker opens at C:\Templates. Choosing "D:\Updates" then makes that the
            ' new value.
            Dim chosen As String = If(vOption = BrowseOption.SharePointOnline, _getSharePointUrlAction(RootPathUpdates), _getLocalPathAction(RootPathUpdates))
            ' A null or empty result, as from a cancelled picker, keeps the current path.
            If Not String.IsNullOrEmpty(chosen) Then RootPathUpdates = chosen
        End Sub

        Private Function GetLocalPath(startPath As String) As String
            ' This view model object is passed as the owner of the local folder prompt, along with
            ' its caption and instruction text.
            Return mDOM.oDMVBLib.iFile.PromptForLocalFolderFullName(Me, startPath, "Locate the PresLink\templates folder on the server", "Please select a folder:")
        End Function

        Private Function GetSharePointUrl(startPath As String) As String
            ' The cloud picker uses the window handle stored by the constructor as its parent.
            Return DMVBLibB.iFile.PromptForCloudFolderFullName(_parentWindowHandle, startPath)
        End Function


#Region "Dispose"
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Only the browse-files model created in the constructor is disposed. The SharePoint
            ' model that was passed in is left to its owner.
            _browseFilesViewModel?.Dispose()
        End Sub
#End Region
    End Class
End Namespace
