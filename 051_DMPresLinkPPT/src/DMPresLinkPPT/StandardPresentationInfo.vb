Imports DMLinkLib
Imports Microsoft.Office.Interop.PowerPoint
Imports Newtonsoft.Json
Namespace DMPresLinkPPT
Partial Public Class StandardPresentationInfo

#Region "Public Properties"
    Public Property Name As String

    Public Property Path As String

    Public Property FullName As String

    ''' <summary>
    ''' Read-only with an initializer, so Json.NET fills this existing list on deserialization
    ''' instead of replacing it.
    ''' </summary>
    Public ReadOnly Property Slides As List(Of StandardSlideInfo) = New List(Of StandardSlideInfo)

    ''' <summary>
    ''' Not serialized, so it stays Nothing on instances loaded from JSON.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property SourcePresentation As Presentation
#End Region

#Region "Constructor"
    Public Sub New()
    End Sub

    Public Sub New(vPresentation As Presentation)
        _SourcePresentation = vPresentation

        'Copy data from Presentation object
        Name = vPresentation.Name
        Path = vPresentation.Path
        FullName = vPresentation.FullName

        For Each obj In vPresentation.Slides
            Slides.Add(New StandardSlideInfo(obj))
        Next

        ' Called last so the slide list is complete before the file is generated.
        GenerateJsonFile()
    End Sub
#End Region

    ''' <summary>
    ''' Writes the data beside the presentation as JSON, under its name (Standard Slides.potx gives
    ''' Standard Slides.json), where StandardContentHelper reads it back while it is the newer. A
    ''' failure is logged.
    ''' </summary>
    Private Sub GenerateJsonFile()
        Try
            System.IO.File.WriteAllText(System.IO.Path.Combine(Path, System.IO.Path.GetFileNameWithoutExtension(Name) & mConst.dmJsonFileExtension), JsonConvert.SerializeObject(Me))
        Catch ex As Exception
            EvtaTra.Utilities.Logger.LogError(ex)
        End Try
    End Sub

End Class
End Namespace
