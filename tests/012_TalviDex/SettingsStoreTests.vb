Imports System.Reflection
Imports BelreVo.Utilities.Atlas.Settings
Imports Microsoft.Office.Interop
Imports TalviDex
Imports Xunit

''' <summary>
''' The user settings as the user settings window's OK saves them to the settings store, and as the
''' next session loads them from it. The settings server (071) does not run under Mono: its values
''' are kept in memory, in the settings client's place.
''' </summary>
Public Class SettingsStoreTests
    Implements IAtlasSettingsClient, IDisposable

    ''' <summary>
    ''' The settings client is kept in the private static field _settings of SettingsConnector.
    ''' Reflection lets the test put itself there, so every settings read and write goes to the
    ''' in-memory _store.
    ''' </summary>
    Private Shared ReadOnly Client As FieldInfo = GetType(DMVBLibB.SettingsConnector).GetField("_settings", BindingFlags.NonPublic Or BindingFlags.Static)
    ''' <summary>
    ''' Field initializers run before the constructor body, so this holds the client that was in
    ''' place before the swap, and Dispose puts it back.
    ''' </summary>
    Private ReadOnly _clientBefore As Object = Client.GetValue(Nothing)
    Private ReadOnly _store As New Dictionary(Of String, SettingList)

    Public Sub New()
        Dim ok As Boolean
        Call New iPublic().NewPublic(ok, New Excel.Application(), New DMVBLibB.iVBLibPublic(), New GaldaTro.iXLLibPublic())
        Client.SetValue(Nothing, Me)
        ' mDOM.UserSettings is emptied here and again in Dispose, so no settings object from one
        ' test reaches the next.
        mDOM.UserSettings = Nothing
    End Sub

    <Fact>
    Public Sub TheGeneralAutoColorAndUndoSettingsSavedComeBackInTheNextSession()
        ' The store is still empty, so loading gives the defaults asserted next.
        Dim fresh = mReadWriteModern.LoadUserSettingsFromDatabase()
        Assert.Equal(GaldaTro.mConst.dmDefaultUndoCellMax, fresh.UndoCellMax)
        Assert.True(fresh.bUndoBorders)
        Assert.True(fresh.bClearConditionalFormats)
        Assert.Equal(GaldaTro.mConst.dmDefaultInputColor, fresh.InputColor)

        ' bClearConditionalFormats and bUndoBorders are not set here, so they are saved as False.
        ' The loaded values show that False replaces the True defaults seen above.
        Dim saved As New cUserSettings With {.ZoomInterval = 15, .ErrorMsg = """n/a""", .bAutoColorOn = True, .bAutoColorDate = True,
            .InputColor = 255, .UndoCellMax = 250, .bUndoFontName = True}
        saved.Styles.Add(New cStyle With {.FriendlyName = "Whole", .NumberFormat = "0"})
        saved.SheetStyle = saved.Styles.Item("Whole")
        mReadWriteModern.SaveUserSettingsToDatabase(saved)
        Dim loaded = mSmartCommands.LoadedUserSettings()

        Assert.Equal(15, loaded.ZoomInterval)
        Assert.Equal("""n/a""", loaded.ErrorMsg)
        Assert.Equal("0", loaded.SheetStyle.NumberFormat)
        Assert.False(loaded.bClearConditionalFormats)
        Assert.True(loaded.bAutoColorOn AndAlso loaded.bAutoColorDate AndAlso Not loaded.bAutoColorText)
        Assert.Equal(255, loaded.InputColor)
        Assert.Equal(250, loaded.UndoCellMax)
        Assert.True(loaded.bUndoFontName)
        Assert.False(loaded.bUndoBorders)
    End Sub

    Public Function GetValue(path As String, name As String) As String Implements BelreVo.Interop.AtlasSettings.ISettingsClient.GetValue
        ' A path that was never written gives Nothing through the null-conditional.
        Return GetSettings(path)?.GetSettingValue(name)
    End Function

    Public Sub SetValue(path As String, name As String, value As String) Implements BelreVo.Interop.AtlasSettings.ISettingsClient.SetValue
        ' The first value written under a path creates that path's SettingList.
        If Not _store.ContainsKey(path) Then _store(path) = New SettingList
        _store(path).AddSetting(name, value)
    End Sub

    Public Function GetSettings(path As String) As SettingList Implements IAtlasSettingsClient.GetSettings
        Return If(_store.ContainsKey(path), _store(path), Nothing)
    End Function

    ''' <summary>
    ''' Restoring defaults does nothing here, and GetDefaults gives Nothing, because the in-memory
    ''' store holds only the values written to it.
    ''' </summary>
    Public Sub RestoreDefaults(path As String) Implements BelreVo.Interop.AtlasSettings.ISettingsClient.RestoreDefaults
    End Sub

    Public Sub RestoreSingleDefault(path As String, name As String) Implements BelreVo.Interop.AtlasSettings.ISettingsClient.RestoreSingleDefault
    End Sub

    Public Function GetDefaults() As SettingList Implements IAtlasSettingsClient.GetDefaults
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Client.SetValue(Nothing, _clientBefore)
        mDOM.UserSettings = Nothing
    End Sub
End Class
