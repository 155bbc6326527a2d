''' <summary>
''' LoadFromXML reads Name, Top, the Left attribute (into lLeft) and OffsetFrom from the node,
''' converting each to its field's type, and returns True only if no read or conversion raises an
''' error.
''' </summary>
Public Class iStdPosn

    Public Name As String
    Public Top As Single
    Public lLeft As Single
    Public OffsetFrom As Integer
    Private Const gcXMLItem As String = "Item"
    Private Const gcXMLName As String = "Name"
    Private Const gcXMLTop As String = "Top"
    Private Const gcXMLLeft As String = "Left"
    Private Const gcXMLOffsetFrom As String = "OffsetFrom"


    Public Function LoadFromXML(vNode) As Boolean
        On Error GoTo ProcError

        Name = oXML.GAttr(gcXMLName, CType(vNode, XElement))
        Top = oXML.GAttr(gcXMLTop, CType(vNode, XElement))
        lLeft = oXML.GAttr(gcXMLLeft, CType(vNode, XElement))
        OffsetFrom = oXML.GAttr(gcXMLOffsetFrom, CType(vNode, XElement))

        LoadFromXML = True

ProcError:
        Exit Function
    End Function

End Class
