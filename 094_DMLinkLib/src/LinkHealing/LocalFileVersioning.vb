' Finds the newest file in a linked source's directory that shares the source's base name and
' extension. The public method checks the source, lists files of that extension through the
' injected repository, and hands them to the shared overload, which filters them and picks one by
' last-modified time. InvalidOperationException failures are logged as warnings and all other
' failures as errors, and every exception is rethrown to the caller.
Imports DMVBLibB
Imports EvtaTra.Utilities

Namespace LinkHealing
    Friend Class LocalFileVersioning
        Implements ILocalFileVersioning

        Private ReadOnly _versionFileInfoRepository As ILocalFileVersionInfoRepository
        Friend Sub New(ByVal versionFileInfoRepository As ILocalFileVersionInfoRepository)
            _versionFileInfoRepository = versionFileInfoRepository
        End Sub

        Public Function GetLatestVersionFile(ByVal srcLm As iSrcLM) As BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models.LatestVersionFile _
            Implements ILocalFileVersioning.GetLatestVersionFile

            Try
                If srcLm Is Nothing Then
                    Throw New ArgumentNullException(NameOf(srcLm))
                End If
                Dim originalFileName = srcLm.FileName
                If String.IsNullOrEmpty(originalFileName) Then
                    Throw New ArgumentException($"{NameOf(srcLm.FileName)} was null or empty.", NameOf(srcLm))
                End If
                Dim originalDirectory = srcLm.PathToTry()
                If String.IsNullOrEmpty(originalDirectory) Then
                    Throw New ArgumentException($"{NameOf(srcLm.Path)} was null or empty.", NameOf(srcLm))
                End If

                Dim sourceFileExtension = iString.FileExt(originalFileName)

                ' The extension filters the listing, which is materialised once so it can be
                ' counted and then enumerated.
                Dim filesInDirectory = _versionFileInfoRepository.GetFilesInDirectory(originalDirectory, sourceFileExtension).ToList()

                If filesInDirectory.Count = 0 Then
                    Throw New InvalidOperationException($"No {sourceFileExtension} files found in {originalDirectory}")
                End If

                Return GetLatestVersionFile(originalFileName, filesInDirectory)
            Catch ex As InvalidOperationException
                Logger.LogWarning("Failed to get latest version file", ex, 3)
                Throw
            Catch ex As Exception
                Logger.LogError("Failed to get latest version file", ex)
                Throw
            End Try
        End Function

        Private Shared Function GetLatestVersionFile(ByVal originalFileName As String,
                                                     ByVal directoryFiles As IEnumerable(Of FileVersionInfo)) _
                                                     As BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models.LatestVersionFile

            Dim originalBaseName = iString.ExtractBasenameFromFilename(originalFileName)
            Dim originalExtension = iString.FileExt(originalFileName)
            ' Base names compare ordinally, so case must match exactly.
            Dim filesMatchingBaseNameAndExtension = (From foundFile In directoryFiles
                                                     Where String.Equals(foundFile.Basename, originalBaseName, StringComparison.Ordinal) AndAlso
                                                           iFile.HasSameFileExtension(foundFile.Filename, originalExtension)
                                                     Select foundFile).ToList()


            ' Every match whose name differs from the original name goes into the list handed on
            ' with the result; the original itself can still be chosen below.
            Dim latestVersionFilePaths = (From matchingFile In filesMatchingBaseNameAndExtension
                Where matchingFile.Filename <> originalFileName
                Select matchingFile.Filename).ToList()
            ' First throws InvalidOperationException when nothing matched, for instance when the
            ' directory holds other files of the extension but none with the base name.
            Dim latestVersionFile = filesMatchingBaseNameAndExtension.OrderByDescending(Function(file) file.LastModified).First()
            Return New BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models.LatestVersionFile(latestVersionFile.Filename, latestVersionFilePaths)
        End Function

    End Class
End Namespace
