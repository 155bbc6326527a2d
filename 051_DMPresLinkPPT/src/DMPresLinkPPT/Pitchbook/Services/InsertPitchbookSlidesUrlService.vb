Imports System.Net.Http
Imports DMInterfaces.Pitchbook
Imports DMInterfaces.Pitchbook.Models
Imports DMPresLinkPPT.Pitchbook.Interfaces
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT.Pitchbook.Services
''' <summary>
''' Service to insert Pitchbook slides from a Url.
''' </summary>
Friend Class InsertPitchbookSlidesUrlService
    Implements IInsertPitchbookSlidesUrlService

    ''' <summary>
    ''' This is supplied by the creator, who owns its lifetime and settings such as timeout and base
    ''' address. This class never disposes it.
    ''' </summary>
    Private ReadOnly _httpClient As HttpClient
    Private ReadOnly _insertPitchbookSlidesStreamService As IInsertPitchbookSlidesStreamService


    Friend Sub New(httpClient As HttpClient, insertPitchbookSlidesStreamService As IInsertPitchbookSlidesStreamService)
        _httpClient = httpClient
        _insertPitchbookSlidesStreamService = insertPitchbookSlidesStreamService
    End Sub


    ''' <summary>
    ''' Inserts slides derived from the PPT file located at the provided 
    ''' <paramref name="url"/> location using the provided <paramref name="options"/>.
    ''' </summary>
    ''' <param name="url">
    ''' The URL to the web service that will create the PPT file to insert.
    ''' </param>
    ''' <param name="options">
    ''' The <see cref="InsertPitchbookPowerPointSlidesOptions"/> to use when
    ''' inserting the slides into the PowerPoint presentation.
    ''' </param>
    ''' <returns>
    ''' A <see cref="Task"/> that represents the asynchronous operation.
    ''' </returns>
    Public Async Function InsertSlidesFromUrlAsync(url As String,
                                                   options As InsertPitchbookPowerPointSlidesOptions
                                                  ) As Task Implements IInsertPitchbookSlidesUrlService.InsertSlidesFromUrlAsync
        Logger.LogDebug($"Downloading slides from '{url}'.")

        ' GetStreamAsync throws HttpRequestException on a non-success status, so nothing is
        ' inserted then. Using closes the response stream only after the awaited insertion
        ' finishes or throws.
        Using stream = Await _httpClient.GetStreamAsync(url)
            Await _insertPitchbookSlidesStreamService.InsertSlidesFromStreamAsync(stream, options)
        End Using
    End Function
End Class
End Namespace
