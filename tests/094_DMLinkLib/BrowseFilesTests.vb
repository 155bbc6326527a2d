Imports DMLinkLib.BrowseFiles
Imports DMUtilities
Imports Xunit

''' <summary>
''' The browse split button that the add-ins' source and insert windows show.
''' </summary>
Public Class BrowseFilesTests

    <Fact>
    Public Sub WithoutSharePointOnlineOnlyThisDeviceIsOfferedAndRunByTheMainButton()
        ' The commands do nothing, because only their identity is compared.
        Dim cloud As New RelayCommand(Sub(o) Return, Nothing)
        Dim device As New RelayCommand(Sub(o) Return, Nothing)

        ' With False the menu offers only "Browse This Device" and the main button runs the device
        ' command; with True it runs the cloud command.
        Dim viewModel As New BrowseFilesViewModel(cloud, device, False)

        Assert.Equal({"Browse This Device"}, viewModel.MenuItemCollection.Select(Function(item) item.Header).ToArray())
        Assert.Same(device, viewModel.MainButtonCommand)
        Assert.Same(cloud, New BrowseFilesViewModel(cloud, device, True).MainButtonCommand)
    End Sub
End Class
