' Friend contract that maps the PrimitivesApi options type onto the Pitchbook models' options type
' that the slide inserters take.
Imports DMInterfaces.Pitchbook.Models

Namespace DMPresLinkPPT.Pitchbook.Interfaces
    Friend Interface IInsertPitchbookPowerPointSlidesOptionsConverter
        Function ConvertPrimitivesApiOptions(apiOptions As PrimitivesApi.InsertPitchbookPowerPointSlidesOptions) As InsertPitchbookPowerPointSlidesOptions
    End Interface
End Namespace
