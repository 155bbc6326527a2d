Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Gives the test a data folder of its own (BelreVoDir of the file locations) whose
''' OnlineComponents.ini names the settings' defaults installed beside the program, as the
''' installer writes it; puts the registry back afterwards.
''' </summary>
Public Class UserFolders
    Implements IDisposable

    Private Const FileLocations As String = "Software\BelreVo\FileLocations"
    Public ReadOnly DataFolder As String = Path.Combine(Path.GetTempPath(), "DMVBLibB.Tests." & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(DataFolder)
        File.WriteAllLines(Path.Combine(DataFolder, "OnlineComponents.ini"),
                           {"[83A4CDF8-30C2-44E7-82A9-2F0E078CD468]", "PATH=RalroMexDefaultSettings.json"})
        Using key = Registry.CurrentUser.CreateSubKey(FileLocations)
            key.SetValue("BelreVoDir", DataFolder)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Using key = Registry.CurrentUser.CreateSubKey(FileLocations)
            key.DeleteValue("BelreVoDir", False)
        End Using
        Directory.Delete(DataFolder, True)
    End Sub
End Class
