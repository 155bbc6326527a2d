Imports System.Collections.ObjectModel
Imports System.Windows.Input
Imports BrataRex
Imports BrataRex.SplitButton

Namespace BrowseFiles
''' <summary>
''' The split button of a browse for files: its menu offers SharePoint Online (only where it is
''' enabled) and this device, and its main button runs the option last chosen, SharePoint Online
''' first where it is enabled.
''' </summary>
Public Class BrowseFilesViewModel
    Inherits SplitButtonViewModel

    Private Const CloudIconUri As String = "pack://application:,,,/BrataRex;component/Resources/Images/cloud.png"
    Private Const DeviceIconUri As String = "pack://application:,,,/BrataRex;component/Resources/Images/device.png"

    Private ReadOnly _menuItems As Dictionary(Of BrowseOption, MenuItemDataModel)

    Public Sub New(sharePointOnlineCommand As ICommand, localDriveCommand As ICommand, isSharePointOnlineEnabled As Boolean)
        Me.New(New Dictionary(Of BrowseOption, MenuItemDataModel) From {
                   {BrowseOption.SharePointOnline, New BrowseCloudMenuItemDataModel(sharePointOnlineCommand, "Browse", "Browse SharePoint Online", BrowseOption.SharePointOnline, CloudIconUri)},
                   {BrowseOption.LocalDrive, New BrowseDeviceMenuItemDataModel(localDriveCommand, "Browse", "Browse This Device", BrowseOption.LocalDrive, DeviceIconUri)}
               }, isSharePointOnlineEnabled)
    End Sub

    Public Sub New(menuItems As Dictionary(Of BrowseOption, MenuItemDataModel), isSharePointOnlineEnabled As Boolean)
        MyBase.New(String.Empty, String.Empty, Nothing,
                   New ObservableCollection(Of MenuItemDataModel)(
                       menuItems.Where(Function(item) isSharePointOnlineEnabled OrElse item.Key <> BrowseOption.SharePointOnline).Select(Function(item) item.Value)))
        _menuItems = menuItems
        UpdateMainSplitButton(If(isSharePointOnlineEnabled AndAlso menuItems.ContainsKey(BrowseOption.SharePointOnline), BrowseOption.SharePointOnline, BrowseOption.LocalDrive))
    End Sub

    ''' <summary>
    ''' The option the main button runs: the one last chosen.
    ''' </summary>
    Public Property PreviousBrowseOption As BrowseOption

    ''' <summary>
    ''' Makes the main button run the given option, with its header and icon.
    ''' </summary>
    Public Sub UpdateMainSplitButton(browseOption As BrowseOption)
        PreviousBrowseOption = browseOption
        Dim item As MenuItemDataModel = _menuItems(browseOption)
        Update(item.MainButtonHeader, browseOption.ToString(), item.Command, item.IconUri)
    End Sub
End Class

''' <summary>
''' The menu item that browses SharePoint Online.
''' </summary>
Public Class BrowseCloudMenuItemDataModel
    Inherits MenuItemDataModel

    Public Sub New(command As ICommand, mainButtonHeader As String, header As String, browseOption As BrowseOption, iconUri As String)
        MyBase.New(mainButtonHeader, header, browseOption.ToString(), command, iconUri)
        Me.BrowseOption = browseOption
    End Sub

    Public ReadOnly Property BrowseOption As BrowseOption
End Class

''' <summary>
''' The menu item that browses this device.
''' </summary>
Public Class BrowseDeviceMenuItemDataModel
    Inherits MenuItemDataModel

    Public Sub New(command As ICommand, mainButtonHeader As String, header As String, browseOption As BrowseOption, iconUri As String)
        MyBase.New(mainButtonHeader, header, browseOption.ToString(), command, iconUri)
        Me.BrowseOption = browseOption
    End Sub

    Public ReadOnly Property BrowseOption As BrowseOption
End Class
End Namespace
