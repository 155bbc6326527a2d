''' <summary>
''' A source file entry that also stores Category and Title as extra attributes of the same Item
''' element.
''' </summary>
Public Class iSrcFileLinkedSlide
    Inherits iSrcFile
    Public Category As String = ""
    Public Title As String = ""
    Private Const gcXMLCategory As String = "Category"
    Private Const gcXMLTitle As String = "Title"

    Public Overrides Function LoadFromXML(vNode) As Boolean
        On Error GoTo ProcError

        ' Returns the base result. If reading Category or Title fails, the function exits with
        ' that base result kept.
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
