' Copies slide data from a stream into a temporary file, passes that file's path to an injected
' slide inserter, and then deletes the file on a background task after a delay. The three public
' entry points differ only in which inserter method they call and whether they return information
' about the inserted slides. Two of them share StreamToTempFileAndInsertAsync, while the
' options-based overload repeats the same steps inline. Once the temporary file exists, its
' deletion is scheduled in a Finally block, so it runs whether the copy or the insertion succeeds
' or throws. An optional callback reports when each deletion attempt ends, and the delay source
' can be injected.
Imports System.IO.Abstractions

Imports DMInterfaces
Imports DMInterfaces.Pitchbook.Interfaces
Imports DMInterfaces.Pitchbook.Models
Imports DMInterfaces.Pitchbook.Models.PrimitivesApi
Imports DMPresLinkPPT.Interfaces
Imports DMPresLinkPPT.Pitchbook.Interfaces
Imports EvtaTra.Utilities
Imports DMUtilities
Imports InsertPitchbookPowerPointSlidesOptions = DMInterfaces.Pitchbook.Models.InsertPitchbookPowerPointSlidesOptions

Namespace DMPresLinkPPT.Pitchbook.Services
    Friend Class InsertPitchbookSlidesStreamService
        Implements IInsertPitchbookSlidesStreamService

        Private ReadOnly _pitchbookSlidesInserter As IPitchbookSlidesInserter
        Private ReadOnly _fileSystem As IFileSystem
        ''' <summary>
        ''' Invoked after every background deletion attempt, whether it succeeds or fails. It may be
        ''' Nothing, in which case it is skipped.
        ''' </summary>
        Private ReadOnly _onDeletionCompleted As Action

        Private ReadOnly _taskDelayer As ITaskDelayer


        Public Sub New(
            pitchbookSlidesInserter As IPitchbookSlidesInserter,
            fileSystem As IFileSystem,
            Optional onDeletionCompleted As Action = Nothing,
            Optional taskDelayer As ITaskDelayer = Nothing)

            _pitchbookSlidesInserter = pitchbookSlidesInserter
            _fileSystem = fileSystem

            _onDeletionCompleted = onDeletionCompleted
            ' Falls back to a new TaskDelayer when the caller supplies none, so _taskDelayer is
            ' never Nothing after construction.
            _taskDelayer = If(taskDelayer, New TaskDelayer)
        End Sub


        Public Async Function InsertSlidesFromStreamAsync(stream As IO.Stream, options As InsertPitchbookPowerPointSlidesOptions) As Task Implements IInsertPitchbookSlidesStreamService.InsertSlidesFromStreamAsync
            ' The temp file is created before the Try block. If creating it throws, no deletion is
            ' scheduled.
            Dim filePath = _fileSystem.Path.GetTempFileName()
            Try
                Logger.LogDebug($"Downloading slides to '{filePath}'.")
                Await DownloadFileAsync(stream, filePath)
                Logger.LogDebug($"Downloaded slides to '{filePath}'.")

                ' Runs only after DownloadFileAsync has finished and closed its file stream, so
                ' the inserter reads a complete file.
                _pitchbookSlidesInserter.InsertSlidesFromFile(filePath, options)
                Logger.LogDebug($"Inserted slides from '{filePath}' into the current presentation.")
            Finally
                DeleteTempFileWithDelayInBackground(filePath)
            End Try
        End Function


        Public Async Function InsertSlidesFromStreamAsync(
            stream As IO.Stream,
            Optional targetSlideId As String = Nothing,
            Optional targetPresentationFullName As String = Nothing) _
            As Task(Of IReadOnlyCollection(Of InsertedSlideInfo)) _
            Implements IInsertPitchbookSlidesStreamService.InsertSlidesFromStreamAsync

            ' AddressOf binds to the InsertSlidesFromFile overload that matches the three-string
            ' Func signature expected by the helper.
            Return Await StreamToTempFileAndInsertAsync(
                stream,
                targetSlideId,
                targetPresentationFullName,
                AddressOf _pitchbookSlidesInserter.InsertSlidesFromFile)
        End Function

        Public Async Function InsertSlidesFromStreamWithSourceFormattingAsync(stream As IO.Stream, targetSlideId As String, targetPresentationFullName As String) _
         As Task(Of IReadOnlyCollection(Of InsertedSlideInfo)) Implements IInsertPitchbookSlidesStreamService.InsertSlidesFromStreamWithSourceFormattingAsync

            Return Await StreamToTempFileAndInsertAsync(
                stream,
                targetSlideId,
                targetPresentationFullName,
                AddressOf _pitchbookSlidesInserter.InsertSlidesFromFileWithSourceFormatting)
        End Function

        Private Async Function StreamToTempFileAndInsertAsync(
            stream As IO.Stream,
            targetSlideId As String,
            targetPresentationFullName As String,
            inserterFunc As Func(Of String, String, String, IReadOnlyCollection(Of InsertedSlideInfo))) _
         As Task(Of IReadOnlyCollection(Of InsertedSlideInfo))
            Dim tempFilePath = _fileSystem.Path.GetTempFileName()
            Try
                Logger.LogDebug($"Downloading slides to '{tempFilePath}'.")
                Await DownloadFileAsync(stream, tempFilePath)
                Logger.LogDebug($"Downloaded slides to '{tempFilePath}'.")

                ' The result is returned after the Finally block schedules deletion. That deletion
                ' is not awaited, so the file may still exist when the caller receives the slides.
                Dim insertedSlides = inserterFunc(tempFilePath, targetSlideId, targetPresentationFullName)
                Logger.LogDebug($"Inserted slides from '{tempFilePath}' into the current presentation.")
                Return insertedSlides
            Finally
                DeleteTempFileWithDelayInBackground(tempFilePath)
            End Try
        End Function

        Private Async Function DownloadFileAsync(originStream As IO.Stream, destinationPath As String) As Task
            ' OpenOrCreate opens the existing empty temp file without truncating it. Because the
            ' file starts empty, it ends up holding only the copied bytes. Using closes the stream
            ' before the inserter opens the path.
            Using fileStream = _fileSystem.FileStream.New(destinationPath, IO.FileMode.OpenOrCreate)
                Await originStream.CopyToAsync(fileStream)
            End Using
        End Function

        Private Sub DeleteTempFileWithDelayInBackground(tempFilePath As String)
            ' The task is fire-and-forget, so callers return before deletion happens. All
            ' exceptions are caught inside the task so none go unobserved.
            Task.Run(
                Async Function()
                    Try
                        ' Waits 1000 ms through the injected delayer before deleting. The file
                        ' therefore outlives the insert call by at least that long, unless a
                        ' different delayer changes the wait.
                        Await _taskDelayer.Delay(1000)
                        _fileSystem.File.Delete(tempFilePath)
                        Logger.LogDebug($"Deleted the temporary file: '{tempFilePath}'.")
                    Catch ex As Exception
                        ' A failed deletion is logged and swallowed, which leaves the temporary
                        ' file on disk.
                        Logger.LogError($"Failed to delete the temporary file: '{tempFilePath}'", ex)
                    Finally
                        _onDeletionCompleted?.Invoke()
                    End Try
                End Function)
        End Sub
    End Class

End Namespace
