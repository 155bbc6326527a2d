Imports System.IO
Imports DMInterfaces.Pitchbook
Imports DMInterfaces.Pitchbook.Models
Imports DMInterfaces.Pitchbook.Models.PrimitivesApi
Imports DMPresLinkPPT.Pitchbook.Interfaces
Imports EvtaTra.Utilities
Imports InsertPitchbookPowerPointSlidesOptions = DMInterfaces.Pitchbook.Models.InsertPitchbookPowerPointSlidesOptions

Namespace DMPresLinkPPT.Pitchbook.Services
''' <summary>
''' Service to insert Pitchbook slides from a Base64 string.
''' </summary>
Friend Class InsertPitchbookBase64SlidesService
    Implements IInsertPitchbookBase64SlidesService


    ''' <summary>
    ''' Every public member ends in a call on this service. This class only turns its input into a
    ''' stream and passes the options or targets on unchanged.
    ''' </summary>
    Private ReadOnly _insertPitchbookSlidesStreamService As IInsertPitchbookSlidesStreamService


    Friend Sub New(insertPitchbookSlidesStreamService As IInsertPitchbookSlidesStreamService)
        _insertPitchbookSlidesStreamService = insertPitchbookSlidesStreamService
    End Sub


    ''' <summary>
    ''' Inserts one or more slides from the provided <paramref name="base64File"/>
    ''' into the the active panel in the current app using the provided 
    ''' <paramref name="options"/>.
    ''' </summary>
    ''' <param name="base64File">
    ''' The string containing the <paramref name="base64File"/> to derive the slides from.
    ''' </param>
    ''' <param name="options">
    ''' The <see cref="InsertPitchbookPowerPointSlidesOptions"/> to use when
    ''' inserting the slides into the PowerPoint presentation.
    ''' </param>
    ''' <exception cref="InvalidOperationException">
    ''' Thrown when the tool is not running from either within a PowerPoint Presentation in Edit mode,
    ''' or a Word Document in Edit mode.
    ''' </exception>
    ''' <returns>
    ''' A <see cref="Task"/> that represents the asynchronous operation.
    ''' </returns>
    Public Function InsertSlidesFromBase64Async(base64File As String, options As InsertPitchbookPowerPointSlidesOptions) As Task Implements IInsertPitchbookBase64SlidesService.InsertSlidesFromBase64Async
        ' This overload is not Async, so a null string (ArgumentNullException) or malformed Base64
        ' (FormatException) throws straight to the caller before any task exists. Each 4
        ' characters decode to 3 bytes, less padding, so 8 characters ending in "==" give 4 bytes.
        Return InsertSlidesFromBase64Async(Convert.FromBase64String(base64File), options)
    End Function

    ''' <summary>
    ''' Inserts one or more slides from the provided <paramref name="base64File"/>
    ''' into the the active panel in the current app using the provided 
    ''' <paramref name="options"/>.
    ''' </summary>
    ''' <param name="base64File">
    ''' The array containing the <paramref name="base64File"/> bytes to derive the slides from.
    ''' </param>
    ''' <param name="options">
    ''' The <see cref="InsertPitchbookPowerPointSlidesOptions"/> to use when
    ''' inserting the slides into the PowerPoint presentation.
    ''' </param>
    ''' <exception cref="InvalidOperationException">
    ''' Thrown when the tool is not running from either within a PowerPoint Presentation in Edit mode,
    ''' or a Word Document in Edit mode.
    ''' </exception>
    ''' <returns>
    ''' A <see cref="Task"/> that represents the asynchronous operation.
    ''' </returns>
    Public Async Function InsertSlidesFromBase64Async(base64File As Byte(), options As InsertPitchbookPowerPointSlidesOptions) As Task Implements IInsertPitchbookBase64SlidesService.InsertSlidesFromBase64Async
        Logger.LogDebug("Inserting slides from Base64 file.")

        ' The stream starts at position 0 over the whole array, so the stream service reads from
        ' the first byte. A null array makes this constructor throw, and because the method is
        ' Async, that surfaces through the returned task.
        Dim stream As New MemoryStream(base64File)
        Await _insertPitchbookSlidesStreamService.InsertSlidesFromStreamAsync(stream, options)
    End Function


    ''' <summary>
    ''' Inserts one or more slides from the provided <paramref name="base64File"/>
    ''' into the target PowerPoint Presentation.
    ''' </summary>
    ''' <param name="base64File">
    ''' The string containing the <paramref name="base64File"/> to derive the slides from.
    ''' </param>
    ''' <param name="targetSlideId">
    ''' The Slide ID in the target PowerPoint Presentation to insert the slides after.
    ''' </param>
    ''' <param name="targetPresentationFullName">
    ''' The Full Path to the target PowerPoint Presentation to insert the slides into.
    ''' </param>
    ''' <exception cref="ArgumentNullException">
    ''' Thrown when the <paramref name="targetSlideId"/> 
    ''' or the <paramref name="targetPresentationFullName"/> are not provided.
    ''' </exception>
    ''' <exception cref="InvalidOperationException">
    ''' Thrown when the tool is not running from either within a PowerPoint Presentation in Edit mode,
    ''' or a Word Document in Edit mode.
    ''' </exception>
    ''' <returns>
    ''' A <see cref="Task(Of IReadOnlyCollection(Of InsertedSlideInfo))"/> representing the asynchronous operation.
    ''' </returns>
    Public Async Function InsertSlidesFromBase64Async(base64File As String,
                                                      Optional targetSlideId As String = Nothing,
                                                      Optional targetPresentationFullName As String = Nothing
                                                     ) As Task(Of IReadOnlyCollection(Of InsertedSlideInfo)) Implements IInsertPitchbookBase64SlidesService.InsertSlidesFromBase64Async
        ' Decoding is shared with the source-formatting variant, and only the bound stream-service
        ' method differs. A target left as Nothing is passed on as is, since this class does not
        ' check either one.
        Return Await DecodeAndForwardAsync(base64File,
                                           targetSlideId,
                                           targetPresentationFullName,
                                           AddressOf _insertPitchbookSlidesStreamService.InsertSlidesFromStreamAsync
                                          )

    End Function

    ''' <summary>
    ''' Inserts one or more slides from the provided <paramref name="base64File"/>
    ''' into the target PowerPoint Presentation.
    ''' </summary>
    ''' <param name="base64File">
    ''' The string containing the <paramref name="base64File"/> to derive the slides from.
    ''' </param>
    ''' <param name="targetSlideId">
    ''' The Slide ID in the active presentation to insert the slides after.
    ''' </param>
    ''' <param name="targetPresentationFullName">
    ''' The Full Path to the target PowerPoint Presentation to insert the slides into.
    ''' </param>
    ''' <exception cref="ArgumentNullException">
    ''' Thrown when the <paramref name="targetSlideId"/> 
    ''' or the <paramref name="targetPresentationFullName"/> are not provided.
    ''' </exception>
    ''' <exception cref="InvalidOperationException">
    ''' Thrown when the tool is not running from either within a PowerPoint Presentation in Edit mode,
    ''' or a Word Document in Edit mode.
    ''' </exception>
    ''' <returns>
    ''' A <see cref="Task(Of IReadOnlyCollection(Of InsertedSlideInfo))"/> representing the asynchronous operation.
    ''' </returns>
    Public Async Function InsertSlidesFromBase64WithSourceFormattingAsync(base64File As String,
                                                                         targetSlideId As String,
                                                                         targetPresentationFullName As String
                                                                        ) As Task(Of IReadOnlyCollection(Of InsertedSlideInfo)) Implements IInsertPitchbookBase64SlidesService.InsertSlidesFromBase64WithSourceFormattingAsync
        ' The steps are the same as the plain overload, but this is bound to the stream-service
        ' method that keeps the inserted slides' source formatting.
        Return Await DecodeAndForwardAsync(base64File,
                                           targetSlideId,
                                           targetPresentationFullName,
                                           AddressOf _insertPitchbookSlidesStreamService.InsertSlidesFromStreamWithSourceFormattingAsync
                                          )

    End Function


    ''' <summary>
    ''' Decodes and forwards a Base64 file string to a stream processing function.
    ''' </summary>
    ''' <param name="base64File">
    ''' The string containing the <paramref name="base64File"/> to derive the slides from.
    ''' </param>
    ''' <param name="targetSlideId">
    ''' The Slide ID in the active presentation to insert the slides after.
    ''' </param>
    ''' <param name="targetPresentationFullName">
    ''' The Full Path to the target PowerPoint Presentation to insert the slides into.
    ''' </param>
    ''' <param name="streamFunc">
    ''' The function to call with the decoded stream, target slide ID, and target presentation full name.
    ''' </param>
    ''' <exception cref="ArgumentNullException">
    ''' Thrown when the <paramref name="targetSlideId"/> 
    ''' or the <paramref name="targetPresentationFullName"/> are not provided.
    ''' </exception>
    ''' <exception cref="InvalidOperationException">
    ''' Thrown when the tool is not running from either within a PowerPoint Presentation in Edit mode,
    ''' or a Word Document in Edit mode.
    ''' </exception>
    ''' <returns>
    ''' A <see cref="Task(Of IReadOnlyCollection(Of InsertedSlideInfo))"/> representing the asynchronous operation.
    ''' </returns>
    Private Async Function DecodeAndForwardAsync(base64File As String,
                                                 targetSlideId As String,
                                                 targetPresentationFullName As String,
                                                 streamFunc As Func(Of Stream, String, String, Task(Of IReadOnlyCollection(Of InsertedSlideInfo)))
                                                ) As Task(Of IReadOnlyCollection(Of InsertedSlideInfo))

        Logger.LogDebug("Inserting slides from Base64 file.")

        ' Because this method is Async, a null or malformed string does not throw to the caller
        ' here. The exception faults the returned task instead, unlike the String/options
        ' overload, which throws synchronously.
        Dim bytes As Byte() = Convert.FromBase64String(base64File)
        Dim stream As New MemoryStream(bytes)
        ' The argument order is stream, slide ID, then presentation name, matching both
        ' stream-service methods the callers bind. Swapping the two strings would still compile,
        ' since both are String.
        Return Await streamFunc(stream, targetSlideId, targetPresentationFullName)
    End Function
End Class
End Namespace
