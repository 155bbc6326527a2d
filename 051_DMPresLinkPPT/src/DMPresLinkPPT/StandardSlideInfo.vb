' Serializable snapshot of one slide: its name, title, position, ID, three tag values and a record
' for each shape. The Slide constructor reads a live slide while a standard presentation is
' loaded. The empty constructor lets JSON deserialization rebuild the same data from the cache
' file.
Imports DMLinkLib
Imports Microsoft.Office.Interop.PowerPoint
Namespace DMPresLinkPPT
Public Class StandardSlideInfo

#Region "Properties copied from Slide object"
    Private _Name As String
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' Title and Index are public fields rather than properties; Json.NET serializes public fields
    ''' too, so they still go into and come out of the JSON.
    ''' </summary>
    Public Title As String
    Public Index As Integer

    Private _ID As Integer
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property

    Private _NewTableOfContents As String
    Public Property NewTableOfContents As String
        Get
            Return _NewTableOfContents
        End Get
        Set(value As String)
            _NewTableOfContents = value
        End Set
    End Property

    Private _TableOfContents As String
    Public Property TableOfContents As String
        Get
            Return _TableOfContents
        End Get
        Set(value As String)
            _TableOfContents = value
        End Set
    End Property

    Private _Disclaimer As String
    Public Property Disclaimer As String
        Get
            Return _Disclaimer
        End Get
        Set(value As String)
            _Disclaimer = value
        End Set
    End Property

    Public ReadOnly Property Shapes As List(Of StandardShapeInfo) = New List(Of StandardShapeInfo)
#End Region

#Region "Constructor"
    Public Sub New()

    End Sub

    Public Sub New(vSlide As Slide)
        Name = vSlide.Name
        Title = mDOM.oDMPPTLib.iSlide.SlideTitle(vSlide)
        ' Index is the slide's current position and shifts when slides are reordered, while ID
        ' stays with the slide.
        Index = vSlide.SlideIndex
        ID = vSlide.SlideID

        'get custom slide properties
        NewTableOfContents = vSlide.Tags("NewTOC")
        TableOfContents = vSlide.Tags("TOC")
        Disclaimer = vSlide.Tags("Disclaimer")


        ' Slide.Shapes lists only top-level shapes, so shapes inside a group get no record of
        ' their own.
        For Each obj In vSlide.Shapes
            Shapes.Add(New StandardShapeInfo(obj))
        Next
    End Sub

#End Region


End Class
End Namespace
