Imports EvtaTra.Utilities
Imports DMUtilities

Public Class AltStartupPathUtility
    ' Fix: Issue 9554 - Evaluate the existing alt startup path in the registry
    ' upon opening every workbook and delete them if they don't exist
    ' both in the file system and the registry.
    Private Const AltStartup = "AltStartup"
    Private Const dmRegOldAltStartupPath = "OldAltStartupPath"

    ''' <summary>
    ''' Returns the major versions among 14, 15 and 16 that have an Excel key under the current
    ''' user's Office registry; empty list when none, Nothing if the lookup throws.
    ''' </summary>
    Public Shared Function ExcelVersionsInstalled() As List(Of Integer)
        Try
            Dim excelVersions = New List(Of Integer)
            For i = 14 To 16
                ' Check for 14, 15 or 16 version. Please note that excel versions start with 14 NOT 13!
                If (DMVBLibB.iRegistry.KeyExists(Win.HKEY_CURRENT_USER.ToInt32, "Software\Microsoft\Office\" & i & ".0\Excel")) Then
                    excelVersions.Add(i)
                End If
            Next
            Return excelVersions
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The folder of the program's Book and Sheet templates, under Excel's start-up folder.
    ''' </summary>
    Public Shared Function TemplateFolder() As String
        Return IO.Path.Combine(mDOM.HostApp.StartupPath, "BelreVoXLTX")
    End Function

    ''' <summary>
    ''' Points each installed Excel version's alternate start-up folder at TemplateFolder, so new
    ''' workbooks and sheets take its templates; the path set before is kept to be restored.
    ''' </summary>
    Public Shared Sub SetAltStartupPaths()
        Try
            Dim lFolder As String = TemplateFolder()
            For Each lVersion In ExcelVersionsInstalled()
                Using lKey = OptionsKey(lVersion)
                    Dim lCurrent As String = CStr(lKey.GetValue(AltStartup, ""))
                    If String.Equals(lCurrent, lFolder, StringComparison.OrdinalIgnoreCase) Then Continue For
                    lKey.SetValue(dmRegOldAltStartupPath, lCurrent)
                    lKey.SetValue(AltStartup, lFolder)
                End Using
            Next
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gives each installed Excel version back the alternate start-up folder that
    ''' SetAltStartupPaths replaced (none, when there was none).
    ''' </summary>
    Public Shared Sub ResetAltStartupPaths()
        Try
            For Each lVersion In ExcelVersionsInstalled()
                Using lKey = OptionsKey(lVersion)
                    Dim lOld As Object = lKey.GetValue(dmRegOldAltStartupPath)
                    If lOld Is Nothing Then Continue For
                    If CStr(lOld) = "" Then lKey.DeleteValue(AltStartup, False) Else lKey.SetValue(AltStartup, lOld)
                    lKey.DeleteValue(dmRegOldAltStartupPath, False)
                End Using
            Next
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Shared Function OptionsKey(vVersion As Integer) As Microsoft.Win32.RegistryKey
        Return Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\" & vVersion & ".0\Excel\Options")
    End Function

End Class
