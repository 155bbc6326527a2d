' Keeps the local "Default Template" folder in step with the running assembly's file version. The
' shared constructor resolves the templates folder, that subfolder and its version file once.
' CopyTemplatesFromBackup then rebuilds the subfolder when it is missing, lacks a required file or
' records a different version. The rebuild deletes the folder, extracts a zip obtained from
' DefaultSettingsConnector and writes the current version. Errors in the check or the rebuild are
' logged and not passed to the caller.
Imports EvtaTra.Utilities
Imports System.IO
Imports System.Reflection
Imports Microsoft.VisualBasic
Imports System.IO.Compression

Public Class DefaultTemplateManager

#Region"\Default Template Constants"

    Private Const FolderDefaultTemplate As String = "Default Template"
    Private Const TemplateVersionFileName As String = "TemplateVersion.txt"

#End Region

#Region"\Template Folder References"

    Private Shared ReadOnly DefaultTemplatePath As String
    Private Shared ReadOnly TemplatePath As String

#End Region

#Region"\File References"

    Private Shared ReadOnly TemplateVersionFile As String

#End Region


    ''' <summary>
    ''' Because the exception is rethrown, a failure here makes every later use of the class raise
    ''' TypeInitializationException.
    ''' </summary>
    Shared Sub New()
        Try
            TemplatePath = New iFileLocations().PresLinkLocalTemplatesPath

            DefaultTemplatePath = Path.Combine(TemplatePath, FolderDefaultTemplate)

            TemplateVersionFile = Path.Combine(DefaultTemplatePath, TemplateVersionFileName)
        Catch ex As Exception
            Logger.LogError($"Failed to initialize DefaultTemplateManager. TemplatePath: {TemplatePath}", ex)
            Throw
        End Try

    End Sub

    Public Shared Sub CopyTemplatesFromBackup()
        Try
            ' OrElse runs the checks in order and stops at the first failure, so the version file
            ' is read only after ContainsRequiredFiles has found it.
            If Not iFile.PathIsValid(DefaultTemplatePath, False) OrElse
                 Not ContainsRequiredFiles() OrElse
                 Not DoTemplateVersionsMatch() Then

                ExtractTemplatesAndGenerateVersionNumber()
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub

    Private Shared _currentAtlasVersion As String

    Private Shared ReadOnly Property CurrentAtlasVersion() As String
        Get
            If _currentAtlasVersion Is Nothing Then
                ' Reads the Version of the first AssemblyFileVersionAttribute late-bound, and
                ' keeps the result for the rest of the process.
                _currentAtlasVersion = (Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(AssemblyFileVersionAttribute), False)(0)).Version.ToString()
            End If
            Return _currentAtlasVersion
        End Get
    End Property

    Private Shared Function ContainsRequiredFiles() As Boolean
        Try
            Dim requiredFiles = New List(Of String) From
            {
                TemplateVersionFile,
                "PresLink Chart Gallery.xlsx",
                "Standard Colors.potx",
                "Standard Shapes.potx",
                "Standard Slides.potx"
            }
            For Each requiredFile In requiredFiles
                ' When TemplatePath is rooted, TemplateVersionFile is already a full path and
                ' Path.Combine returns it unchanged; the plain file names are joined to
                ' DefaultTemplatePath.
                If Not iFile.FileExists(Path.Combine(DefaultTemplatePath, requiredFile)) Then
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            Logger.LogError("There was an error checking the required files.", ex)
            Return False
        End Try
    End Function

    Private Shared Sub ExtractTemplatesAndGenerateVersionNumber()
        ' The old folder is removed first because ZipFile.ExtractToDirectory throws when a file it
        ' would write already exists.
        If iFile.PathIsValid(DefaultTemplatePath, False) Then
            iFile.DeleteDirectory(DefaultTemplatePath)
        End If
        ExtractTemplatesFromPrometheus()
        GenerateTemplateVersionFile()
    End Sub

    ''' <summary>
    ''' Generates the TemplateVersion.txt file in the Default Templates Directory. This contains the version number of PresLink.
    ''' </summary>
    ''' <remarks>If the file exists, overwrite it.</remarks>
    Private Shared Sub GenerateTemplateVersionFile()
        Using writer = New StreamWriter(TemplateVersionFile)
            Try
                writer.Write(CurrentAtlasVersion)
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Using
    End Sub

    Private Shared Function DoTemplateVersionsMatch() As Boolean
        Dim templateVersionText = GetTemplateVersion()

        If templateVersionText Is Nothing Then
            Logger.LogWarning("No version number was retrieved from TemplateVersion.txt")
            Return False
        End If

        ' The whole file text must equal the version exactly, so any extra character such as a
        ' trailing newline counts as a mismatch; GenerateTemplateVersionFile writes the version
        ' with no newline.
        Return templateVersionText.Equals(CurrentAtlasVersion)
    End Function

    Private Shared Function GetTemplateVersion() As String
        Using reader = New StreamReader(TemplateVersionFile)
            Return reader.ReadToEnd()
        End Using
    End Function

    Private Shared Sub ExtractTemplatesFromPrometheus()
        Dim vPrometheusFilePath As String = Nothing
        Try
            vPrometheusFilePath = DefaultSettingsConnector.GetPrometheusFileFromGuidOrHeader("{22C7A910-F355-4AA1-8552-08E5B96C14A3}")

            Logger.LogDebug($"Prometheus Zip File Path: {vPrometheusFilePath}{Environment.NewLine}Local Templates Folder Path: {TemplatePath}")

            ' Entries land relative to TemplatePath, so the required files reach
            ' DefaultTemplatePath only if the archive stores them under a "Default Template"
            ' folder.
            ZipFile.ExtractToDirectory(vPrometheusFilePath, TemplatePath)
        Catch ex As Exception
            Logger.LogError($"Failed to successfully extract template files from Prometheus to Templates folder.{Environment.NewLine}" _
                & $"Prometheus Zip File Path: {vPrometheusFilePath}{Environment.NewLine}" _
                & $"Local Templates Folder Path: {TemplatePath}", ex)
            ' The rethrow skips GenerateTemplateVersionFile; CopyTemplatesFromBackup catches and
            ' logs it.
            Throw
        End Try
    End Sub
End Class
