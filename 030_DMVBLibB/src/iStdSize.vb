''' <summary>
''' LoadFromXML fills Name, Width and Height from the node's attributes and returns True only if no
''' read or conversion fails; an error leaves the fields read before it already set.
''' </summary>
Public Class iStdSize

    Public Name As String
    Public Width As Single
    Public Height As Single
    Private Const gcXMLItem As String = "Item"
    Private Const gcXMLName As String = "Name"
    Private Const gcXMLWidth As String = "Width"
    Private Const gcXMLHeight As String = "Height"


    Public Function LoadFromXML(vNode) As Boolean

        On Error GoTo ProcError

        Name = oXML.GAttr(gcXMLName, CType(vNode, XElement))
        Width = oXML.GAttr(gcXMLWidth, CType(vNode, XElement))
        Height = oXML.GAttr(gcXMLHeight, CType(vNode, XElement))

        LoadFromXML = True

ProcError:
        Exit Function
    End Function

End Class
