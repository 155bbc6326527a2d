' Supplies StandardPresentationInfo for the template's standard shapes and standard slides files.
' A JSON cache beside the template is used when it qualifies. Otherwise the presentation is opened
' through GetPres2 and read, and building the info rewrites the JSON for later calls. Failures are
' logged and returned as Nothing.
Imports System.IO
Imports DMDMSLib
Imports EvtaTra.Utilities
Imports Newtonsoft.Json

Namespace DMPresLinkPPT
Module StandardContentHelper

    ''' <summary>
    ''' rOpened and rConflict are only touched when the JSON yields nothing and the presentation has
    ''' to be opened.
    ''' </summary>
    Public Function GetStandardShapesData(ByVal openDocumentOptions As OpenDocumentOptions, ByRef rOpened As Boolean, ByRef rConflict As Boolean) As StandardPresentationInfo

        Dim standardShapesInfo = GetStandardShapesDataFromJson()

        If Not standardShapesInfo Is Nothing Then
            Return standardShapesInfo
        Else
            Return GetStandardDataFromPresentation(openDocumentOptions, rOpened, rConflict, mConst.dmFileStandardShapesPOT(mDOM.Template.FolderPath, False))
        End If

    End Function

    Public Function GetStandardSlidesData(ByVal openDocumentOptions As OpenDocumentOptions, ByRef rOpened As Boolean, ByRef rConflict As Boolean) As StandardPresentationInfo

        ' Slides use the JSON only when SkipBlankPotGeneration returns True for the blank and
        ' slides template names; otherwise the presentation is always opened, even if a JSON file
        ' exists.
        If mDOM.Template.SkipBlankPotGeneration(mDOM.Template.BlankPOTFullName, mDOM.Template.SlidesPOTFullName) Then
            Dim standardSlidesInfo = GetStandardSlidesDataFromJson()
            If Not standardSlidesInfo Is Nothing Then Return standardSlidesInfo
        End If

        Return GetStandardDataFromPresentation(openDocumentOptions, rOpened, rConflict, mConst.dmFileStandardSlidesPOT(mDOM.Template.FolderPath, False))

    End Function

    Private Function GetStandardDataFromPresentation(ByVal openDocumentOptions As OpenDocumentOptions, ByRef rOpened As Boolean, ByRef rConflict As Boolean, ByVal vPresentationPath As String) As StandardPresentationInfo
        Dim errorMessage As String
        Try
            ' A Nothing result is logged with GetPres2's message, then the thrown exception lands
            ' in the Catch below, so the caller receives Nothing and the failure is logged twice.
            Dim presentation = mDOM.oDMPPTLib.iPres.GetPres2(vPresentationPath, mDOM.Template.FolderPath, openDocumentOptions, rOpened, rConflict, errorMessage)
            If (presentation Is Nothing) Then
                Logger.LogError(errorMessage)
                Throw New ApplicationException($"Unable to get Standard Presentation: {Path.Combine(mDOM.Template.FolderPath, vPresentationPath)}")
            End If

            ' The StandardPresentationInfo constructor writes the JSON file beside the
            ' presentation, which GetStandardDataFromJson can read on later calls.
            Return New StandardPresentationInfo(presentation)
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try
    End Function
    Private Function GetStandardSlidesDataFromJson() As StandardPresentationInfo
        Return GetStandardDataFromJson(mDOM.Template.SlidesPOTFullName, mConst.dmFileStandardSlidesJSON(mDOM.Template.FolderPath))
    End Function

    Private Function GetStandardShapesDataFromJson() As StandardPresentationInfo
        Return GetStandardDataFromJson(mDOM.Template.ShapesPOTFullName, mConst.dmFileStandardShapesJSON(mDOM.Template.FolderPath))
    End Function

    Private Function GetStandardDataFromJson(vStandardPptPath As String, vStandardJsonPath As String) As StandardPresentationInfo
        Try
            ' The cache is read only when FileAMoreRecent returns True for the JSON path against
            ' the template path; otherwise Nothing sends the caller on to the presentation.
            If Not DMVBLibB.iFile.FileAMoreRecent(vStandardJsonPath, vStandardPptPath) Then
                Return Nothing
            End If

            ' Objects rebuilt here have no SourcePresentation, because that property is marked
            ' JsonIgnore. A missing file or bad JSON is caught and gives Nothing.
            Return JsonConvert.DeserializeObject(Of StandardPresentationInfo)(File.ReadAllText(vStandardJsonPath))
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

End Module
End Namespace
