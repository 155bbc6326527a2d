Imports System.ComponentModel
Imports Xunit

''' <summary>
''' The hot keys of the user's region, read from the settings (here their installed defaults: the
''' settings server does not run) and the changes made to them. Their export to a file goes
''' through the hot key manager, a WPF window, which doesn't run under Mono.
''' </summary>
<Collection("User folders")>
Public Class HotKeyTests
    Inherits UserFolders

    ''' <summary>
    ''' Each test starts from a newly built key collection with its keys loaded.
    ''' </summary>
    Public Sub New()
        mDOM.gKeyCollection = New iKeyCollection
        mDOM.gKeyCollection.InitKeys()
    End Sub

    <Fact>
    Public Sub TheRegionsMappingsJoinTheCommonOnesAndNameTheirActionsAndKeys()
        Assert.Equal("US", HotkeyData.Region)
        Dim hotkeys As New HotkeyCollection()

        ' The three keys come from the common mappings joined with the region's mappings; the
        ' common settings hold two of them.
        Assert.Equal({"Ctrl+Shift+A", "Ctrl+Shift+N", "Ctrl+Shift+P"}, hotkeys.Keys.OrderBy(Function(k) k).ToArray())
        Assert.Equal("FastTrackXL.AutoColor", hotkeys.Item("Ctrl+Shift+A").ActionID)
        Assert.True(hotkeys.Item("Ctrl+Shift+P").IsAdmin)
        Assert.False(hotkeys.Item("Ctrl+Shift+A").IsAdmin)
        ' The lower-case application name still matches two of the three hot keys, such as the
        ' FastTrackXL action, so case is ignored.
        Assert.Equal(2, hotkeys.GetHotkeysByApplication("fasttrack").Count)
        Assert.Equal({"PresLinkXL.SendToPowerPoint: Ctrl+Shift+P | 80"}, New iVBLibPublic().GetHotKeyStringByApplication("PresLink"))
    End Sub

    <Fact>
    Public Sub ARemovedHotKeyStaysMarkedAndItsKeyCanBeGivenToAnotherAction()
        Dim stored As New HotkeyCollection()
        Dim staging As New HotkeyCollection(stored)

        ' Removal keeps the entry, marks it deleted and gives it the save value "Deleted".
        Assert.True(staging.RemoveHotkey("Ctrl+Shift+N"))
        Assert.True(staging.Item("Ctrl+Shift+N").IsDeleted)
        Assert.Equal("Deleted", staging.Item("Ctrl+Shift+N").SaveValue)

        Dim moved As New HotkeyModel(stored.Item("Ctrl+Shift+A")) With {.DefaultKey = "Ctrl+Shift+N", .HotKey = "Ctrl+Shift+N"}
        ' Ctrl+Shift+N can take another action because its holder is marked deleted; Ctrl+Shift+P
        ' is still in use, so adding its copy is refused.
        Assert.True(staging.AddHotkey(moved))
        Assert.False(staging.AddHotkey(New HotkeyModel(stored.Item("Ctrl+Shift+P"))))

        ' Compared with the stored keys, N now has another action and counts as changed, while P
        ' is untouched.
        staging.CalculateDifferences(stored)
        Assert.True(staging.Item("Ctrl+Shift+N").HasChanged)
        Assert.False(staging.Item("Ctrl+Shift+P").HasChanged)
    End Sub

    <Fact>
    Public Sub TheKeyDefinitionsAreReadWhenTheHotKeysFirstNeedThem()
        ' With no key collection set, the hot keys still read their definitions, as P's admin flag
        ' shows.
        mDOM.gKeyCollection = Nothing
        Assert.True(New HotkeyCollection().Item("Ctrl+Shift+P").IsAdmin)
    End Sub

    <Fact>
    Public Sub AnAscendingHotKeySortStaysAscendingAfterADescendingOneIsMade()
        Dim ascending As New HotkeyComparer(ListSortDirection.Ascending)
        Dim descending As New HotkeyComparer(ListSortDirection.Descending)
        Dim altKey As New HotkeyModel With {.HotKey = "Alt X"}
        Dim ctrlKey As New HotkeyModel With {.HotKey = "Ctrl X"}

        ' Both comparers exist before either is used, so making the descending one must not
        ' reverse the ascending one.
        Assert.True(ascending.Compare(altKey, ctrlKey) < 0)
        Assert.True(descending.Compare(altKey, ctrlKey) > 0)
    End Sub
End Class
