' Holds an mshtml document, a second one whose events are handled, its address, cached inner text
' and outer HTML, and collections for frames, bookmarks and authors.
#Region " Imports "
Imports mshtml
#End Region

Friend Partial Class cDMHTMLPage
#Region " Constructor and Destructor "

    Public Sub New()
        ' Creates the three public collections empty, so callers can add to them straight after
        ' construction.
        Class_Initialize_Renamed()
    End Sub

#End Region
#Region " Instance Variables "
    Private gHTMLDoc As HTMLDocument
    Private WithEvents gEventDoc As HTMLDocument
    Private gURL As String

    Public DMFrames As Collection
    Public Bookmarks As Collection
    Public Authors As Collection

    Private gDidInnerText As Boolean
    Private gInnerText As String
    Private gOuterHTML As String

#End Region

    Private Sub Class_Initialize_Renamed()
        DMFrames = New Collection
        Bookmarks = New Collection
        Authors = New Collection
    End Sub
End Class
