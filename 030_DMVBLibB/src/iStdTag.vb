' Reads one tag's UID, Name, Locked flag and associated UIDs from an XML node; LoadFromXML returns
' True only when every read and conversion succeeds.
Imports EvtaTra.Utilities

Public Class iStdTag
    Public UID As String
    Public Name As String
    Public Locked As Boolean
    Private gAssnUIDs
    Private Const gcXMLTag As String = "Tag"
    Private Const gcXMLUID As String = "UID"
    Private Const gcXMLName As String = "Name"
    Private Const gcXMLLocked As String = "Locked"
    Private Const gcXMLAssnUIDs As String = "AssnUIDs"
    Private Const gcXMLAssnDelim As String = "|"

    Public Function LoadFromXML(vNode) As Boolean
        On Error GoTo ProcError

        UID = oXML.GAttr(gcXMLUID, CType(vNode, XElement))
        Name = oXML.GAttr(gcXMLName, CType(vNode, XElement))
        Locked = oString.ConvertToBool(oXML.GAttr(gcXMLLocked, CType(vNode, XElement)))
        ' The AssnUIDs attribute holds UIDs joined by "|"; it is split with no limit into the
        ' private gAssnUIDs, so "a|b" gives a and b.
        gAssnUIDs = oString.DMSplit(oXML.GAttr(gcXMLAssnUIDs, CType(vNode, XElement)), gcXMLAssnDelim, -1, 1)

        LoadFromXML = True

ProcError:
        Exit Function
    End Function

End Class
