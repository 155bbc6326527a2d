Imports System.Globalization
Imports System.Threading
Imports Xunit

''' <summary>
''' The library's settings (their installed defaults stand in while the settings server does not
''' run) and the state it works in.
''' </summary>
<Collection("User folders")>
Public Class SettingsAndStateTests
    Inherits UserFolders

    <Fact>
    Public Sub WithoutTheServerTheInstalledDefaultsAnswer()
        Dim settings = DefaultSettingsConnector.Instance

        Assert.True(settings.IsUsingDefaultSettings())
        Assert.Equal("US", settings.GetValue("RalroMex\Hotkeys\Excel", "CurrentRegion"))
        ' This path uses forward slashes and names no existing setting; the lookup gives Nothing
        ' rather than an error.
        Assert.Null(settings.GetValue("RalroMex/Hotkeys/Excel", "NoSuchSetting"))
        Assert.Equal(2, settings.GetSettings(OnlineSettingsConstants.HotkeysExcelMappingsCommon).Count())
        Assert.False(mDOM.DisableHotkeys)
    End Sub

    <Fact>
    Public Sub WhileTheLibraryWorksNumbersAndDatesAreReadTheUsWayAndItsEventsAreOff()
        Dim before = Thread.CurrentThread.CurrentCulture
        ' German culture is set first so that the region flag's change to en-US can be seen.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            ' Inside the Using block the culture is en-US and events are off; disposing the state
            ' restores both, as the lines after it check.
            Using New iDMState(iDMState.dmStateFlags.dmStateRegion Or iDMState.dmStateFlags.dmStateDMEvents)
                Assert.Equal("en-US", Thread.CurrentThread.CurrentCulture.Name)
                Assert.False(mDOM.GlobalEventsOn)
            End Using
            Assert.Equal("de-DE", Thread.CurrentThread.CurrentCulture.Name)
            Assert.True(mDOM.GlobalEventsOn)
        Finally
            ' The thread's culture is put back even if an assertion fails.
            Thread.CurrentThread.CurrentCulture = before
        End Try
    End Sub

    <Fact>
    Public Sub FileNamesArePulledApartAndVersionedUp()
        Dim folder As String = Nothing, name As String = Nothing
        iString.SplitFileFullName("C:\Decks\Q3 Review.pptx", folder, name)
        Assert.Equal("C:\Decks", folder)
        Assert.Equal("Q3 Review.pptx", name)
        ' The name is joined onto a web address ending in a slash, with nothing added between
        ' them.
        Assert.Equal("https://host/sites/a/b.xlsx", iString.MakeFullName("b.xlsx", "https://host/sites/a/"))
        ' A name without a version gets _v1, and an existing _v2 goes up to _v3.
        Assert.Equal("Model_v1.xlsx", iFile.IncrementFilenameVersion("Model.xlsx", False))
        Assert.Equal("Model_v3.xlsx", iFile.IncrementFilenameVersion("Model_v2.xlsx", False))
    End Sub
End Class
