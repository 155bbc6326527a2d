' Persists a single DeltaMetadata as JSON in TemplateMetadata\DeltaMetadata.json under the
' PresLink local root, going through an IFileSystem so tests can substitute the file system.
' StoreDeltaMetadata builds the record from a TemplateDirDelta and writes it,
' RetrieveDeltaMetadata reads it back or returns Nothing when no file exists, and
' ClearDeltaMetadata deletes it. Every path is rebuilt from the root-path delegate on each call.
' Read, write and delete failures are logged and then rethrown to the caller.
Imports Newtonsoft.Json
Imports System.IO
Imports System.IO.Abstractions
Imports EvtaTra.Utilities
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models

Namespace DMPresLinkPPT.TemplateManagers
''' <summary>Provides a class for reading and writing SharePoint template folder delta metadata to the storage location.</summary>
<CodeAnalysis.ExcludeFromCodeCoverage>
Public Class DeltaMetadataRepository
    Implements IDeltaMetadataRepository

    Private Const TemplateMetadataFolderName As String = "TemplateMetadata"
    Private Const DeltaMetadataFileName As String = "DeltaMetadata.json"

    ''' <summary>
    ''' Created on first access of Instance, with the same real file system and static root lookup
    ''' as the parameterless constructor; Lazy's default mode builds it only once even under
    ''' concurrent access.
    ''' </summary>
    Private Shared ReadOnly LazyInstance As Lazy(Of DeltaMetadataRepository) = New Lazy(Of DeltaMetadataRepository)(Function() New DeltaMetadataRepository(New FileSystem(), AddressOf GetPresLinkLocalRootPath))
    Public Shared ReadOnly Property Instance As DeltaMetadataRepository
        Get
            Return LazyInstance.Value
        End Get
    End Property

    ''' <summary>
    ''' Kept as a delegate rather than a string, so the root path is looked up again each time a
    ''' file path is built.
    ''' </summary>
    Private ReadOnly _getPresLinkLocalRootPath As Func(Of String)
    Private ReadOnly _fileSystem As IFileSystem

    Public Sub New()
        MyClass.New(New FileSystem(), AddressOf GetPresLinkLocalRootPath)
    End Sub

    ''' <summary>Creates a new instance for testability.</summary>
    ''' <exception cref="Exception">Thrown if any error occurs during initialization. This class cannot be guaranteed
    ''' to behave correctly if exceptions occur during initialization.</exception>
    Friend Sub New(fileSystem As IFileSystem, getPresLinkLocalRootPath As Func(Of String))
        _fileSystem = fileSystem
        _getPresLinkLocalRootPath = getPresLinkLocalRootPath
    End Sub

    Private Function GetTemplateMetadataFolderPath() As String
        ' For a root of C:\Root this gives C:\Root\TemplateMetadata, and GetDeltaMetadataFilePath
        ' appends DeltaMetadata.json to that.
        Return Path.Combine(_getPresLinkLocalRootPath.Invoke(), TemplateMetadataFolderName)
    End Function

    Private Function GetDeltaMetadataFilePath() As String
        Return Path.Combine(GetTemplateMetadataFolderPath(), DeltaMetadataFileName)
    End Function

    Private Shared Function GetPresLinkLocalRootPath() As String
        Return mDOM.oDMVBLib.iFileLocations.PresLinkLocalRootPath
    End Function

    Public Function RetrieveDeltaMetadata() As DeltaMetadata Implements IDeltaMetadataRepository.RetrieveDeltaMetadata
        ' A missing file is not an error: callers get Nothing and must handle it.
        If Not _fileSystem.File.Exists(GetDeltaMetadataFilePath()) Then
            Logger.LogInfo("Unable to find SharePoint template folder delta metadata file.")
            Return Nothing
        End If

        Return ReadFromFile()
    End Function

    Public Sub StoreDeltaMetadata(templateDirDelta As TemplateDirDelta, Optional previousDeltaMetadata As DeltaMetadata = Nothing) Implements IDeltaMetadataRepository.StoreDeltaMetadata
        Dim folderFullUrl As String
        Dim folderId As String

        ' Folder URL and id come from the delta's root folder item when present, otherwise from
        ' the previous metadata; drive id and token always come from the new delta. With neither
        ' source the call throws before anything is written.
        Dim rootFolderDriveItem = templateDirDelta.GetRootFolderDriveItemOrNull()
        If rootFolderDriveItem IsNot Nothing Then
            folderFullUrl = rootFolderDriveItem.FullUrl
            folderId = rootFolderDriveItem.Id
        ElseIf previousDeltaMetadata IsNot Nothing Then
            folderFullUrl = previousDeltaMetadata.FolderFullUrl
            folderId = previousDeltaMetadata.FolderId
        Else
            Throw New ArgumentException("Unable to determine necessary properties of DeltaMetadata.")
        End If

        Dim deltaMetadata = New DeltaMetadata(folderFullUrl, templateDirDelta.DriveId, folderId, templateDirDelta.DeltaToken)

        ' Replaces any earlier file wholesale.
        WriteToFile(deltaMetadata)
    End Sub

    Public Sub ClearDeltaMetadata() Implements IDeltaMetadataRepository.ClearDeltaMetadata
        Try
            ' Clearing when no file exists does nothing.
            If _fileSystem.File.Exists(GetDeltaMetadataFilePath()) Then
                _fileSystem.File.Delete(GetDeltaMetadataFilePath())
            End If
        Catch ex As Exception
            Logger.LogError("Failed to clear SharePoint template folder delta metadata.", ex)
            Throw
        End Try
    End Sub

    Private Function ReadFromFile() As DeltaMetadata
        Try
            Dim deltaMetadataJson As String = _fileSystem.File.ReadAllText(GetDeltaMetadataFilePath())
            Return JsonConvert.DeserializeObject(Of DeltaMetadata)(deltaMetadataJson)
        Catch ex As Exception
            Logger.LogError("Failed to read SharePoint template folder delta metadata.", ex)
            Throw
        End Try
    End Function

    Private Sub WriteToFile(deltaMetadata As DeltaMetadata)
        Try
            Dim deltaMetadataJson As String = JsonConvert.SerializeObject(deltaMetadata)
            ' WriteAllText does not create missing folders, so the first write creates
            ' TemplateMetadata here; serialization runs first, so a serialization failure leaves
            ' the disk untouched.
            If Not _fileSystem.Directory.Exists(GetTemplateMetadataFolderPath()) Then
                _fileSystem.Directory.CreateDirectory(GetTemplateMetadataFolderPath())
            End If
            _fileSystem.File.WriteAllText(GetDeltaMetadataFilePath(), deltaMetadataJson)
        Catch ex As Exception
            Logger.LogError("Failed to store SharePoint template folder delta metadata.", ex)
            Throw
        End Try
    End Sub
End Class
End Namespace
