''' <summary>
''' Extends the source-file record with a slide Category and Title, written as two more attributes
''' of the same XML element after the base ones, and tells whether PathActive is a folder sitting
''' directly inside the local templates folder.
''' </summary>
Public Class iSrcFileLinkedSlide
    Inherits iSrcFile
    Public Category As String = ""
    Public Title As String = ""
    Private Const gcXMLCategory As String = "Category"
    Private Const gcXMLTitle As String = "Title"

    ''' <summary>
    ''' Whether the slide's source file lies in a template's folder of the local PresLink
    ''' templates folder (PathActive is that template's folder).
    ''' </summary>
    Public ReadOnly Property LocatedInDMTemplateFolder As Boolean
        Get
            If String.IsNullOrEmpty(PathActive) Then Return False
            ' Trailing slashes are trimmed on both sides first, so "C:\T\Deck\" has the parent
            ' "C:\T" and matches a templates path of "C:\T\"; case is ignored.
            Return String.Equals(IO.Path.GetDirectoryName(PathActive.TrimEnd("\"c, "/"c)),
                                 mDOM.oFileLocations.PresLinkLocalTemplatesPath.TrimEnd("\"c, "/"c),
                                 StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public Overrides Function LoadFromXML(vNode) As Boolean
        On Error GoTo ProcError

        LoadFromXML = MyBase.LoadFromXML(vNode)

        Category = oXML.GAttr(gcXMLCategory, CType(vNode, XElement))
        Title = oXML.GAttr(gcXMLTitle, CType(vNode, XElement))

ProcError:
        Exit Function
    End Function

    Protected Overrides Sub StoreXMLValues()
        MyBase.StoreXMLValues()
        oXML.Attr(gcXMLCategory, Category)
        oXML.Attr(gcXMLTitle, Title)
    End Sub
End Class
