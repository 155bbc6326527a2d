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

End Class
End Namespace
