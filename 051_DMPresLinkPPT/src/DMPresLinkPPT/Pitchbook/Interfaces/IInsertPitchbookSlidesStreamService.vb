' Stream-based, fully asynchronous counterpart of the file slide inserter. It offers an options
' overload that returns a plain Task, an overload with optional target slide and presentation, and
' a variant that keeps source formatting.
Imports System.Collections.Generic
Imports System.IO
Imports System.Threading.Tasks

Imports DMInterfaces.Pitchbook.Models


Namespace DMPresLinkPPT.Pitchbook.Interfaces
Friend Interface IInsertPitchbookSlidesStreamService

    Function InsertSlidesFromStreamAsync(stream As Stream, options As InsertPitchbookPowerPointSlidesOptions) As Task

    ''' <summary>
    ''' The task completes with information for each inserted slide; Nothing targets leave the
    ''' choice of target to the implementation.
    ''' </summary>
    Function InsertSlidesFromStreamAsync(stream As Stream, Optional targetSlideId As String = Nothing, Optional targetPresentationFullName As String = Nothing) As Task(Of IReadOnlyCollection(Of PrimitivesApi.InsertedSlideInfo))

    Function InsertSlidesFromStreamWithSourceFormattingAsync(stream As Stream, targetSlideId As String, targetPresentationFullName As String) As Task(Of IReadOnlyCollection(Of PrimitivesApi.InsertedSlideInfo))

End Interface
End Namespace
