' Contract for inserting slides from a file into a presentation. The options overload returns
' nothing, while the other two return information about each inserted slide, one of them keeping
' source formatting.
Imports System.Collections.Generic

Imports DMInterfaces.Pitchbook.Models


Namespace DMPresLinkPPT.Interfaces
Public Interface IPitchbookSlidesInserter

    Sub InsertSlidesFromFile(filePath As String, options As InsertPitchbookPowerPointSlidesOptions)

    ''' <summary>
    ''' Target slide and presentation are optional, so leaving them Nothing hands the choice of
    ''' target to the implementation.
    ''' </summary>
    Function InsertSlidesFromFile(filePath As String, Optional targetSlideId As String = Nothing, Optional targetPresentationFullName As String = Nothing) As IReadOnlyCollection(Of PrimitivesApi.InsertedSlideInfo)

    Function InsertSlidesFromFileWithSourceFormatting(filePath As String, targetSlideId As String, targetPresentationFullName As String) As IReadOnlyCollection(Of PrimitivesApi.InsertedSlideInfo)

End Interface
End Namespace
