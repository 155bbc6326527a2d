Imports System.IO
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports BelreVo.Office.Productivity.Core.ViewModels
Imports Extensibility
Imports LanteRen
Imports LanteRen.VBA_Forms
Imports Xunit
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' The user settings window's view model (fUserSettings is WPF, which Mono lacks: its OK hands the
''' controls' settings to the view model, its Defaults buttons a tab's setting names), with the add-in
''' connected to the stand-in Word as Office connects it.
''' </summary>
<Collection("Word")>
Public Class UserSettingsTests
    Inherits ConnectedWord

    <Fact>
    Public Sub OKWritesTheSettingsTheAddinReadsAndDefaultsGiveBackTheCodesOwn()
        Dim narrow As String = Path.Combine(Path.GetTempPath(), "LanteRenSettings" & Guid.NewGuid().ToString("N") & ".png")
        Using bitmap As New System.Drawing.Bitmap(96, 48)
            bitmap.Save(narrow, System.Drawing.Imaging.ImageFormat.Png)
        End Using
        Try
            Dim settings As New UserSettingsViewModel(New SharePointOnlineSettingsViewModel(Nothing, Nothing, Nothing))
            settings.Settings(mConst.dmRegScaleUpToFit) = True
            settings.SubmitChanges()
            Dim scaledUp = _document.Content.InlineShapes.AddPicture(narrow)
            _word.Selection.SetRange(0, 1)
            _global.ScaleShapeToFit()
            Assert.Equal(468.0F, scaledUp.Width)

            settings.RestoreDefaults({mConst.dmRegScaleUpToFit})
            Dim keptSize = _document.Content.InlineShapes.AddPicture(narrow)
            Dim width As Single = keptSize.Width
            _global.ScaleShapeToFit()
            Assert.Equal(width, keptSize.Width)
            Assert.False(CBool(mPL.ReadSetting(mConst.dmRegScaleUpToFit, False)))
        Finally
            File.Delete(narrow)
        End Try
    End Sub
End Class
