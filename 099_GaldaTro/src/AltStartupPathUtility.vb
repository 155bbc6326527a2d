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

End Class
