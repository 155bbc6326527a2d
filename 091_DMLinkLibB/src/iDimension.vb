Public Class iDimension
    Private Const gcDimension As String = "Dim"
    Private Const gcName As String = "N"
    Private Const gcValue As String = "V"
    Private Const gcDataType As String = "T"

    Public Name As String
    Public Value As Object
    ''' <summary>
    ''' Nothing here checks that the value is a dmDimType constant.
    ''' </summary>
    Public DataType As String 'One of iLinkLibConst.dmDimType constants
    Public ValueStr As String 'Value converted to String. Used to persist date
                            'correctly.

    ''' <summary>The dimension as its Dim element: its name (N) and value (V).</summary>
    Public Function ToXMLNode() As System.Xml.Linq.XElement
        Return New System.Xml.Linq.XElement(gcDimension, New System.Xml.Linq.XAttribute(gcName, If(Name, "")), New System.Xml.Linq.XAttribute(gcValue, If(Value, "").ToString()))
    End Function

    ''' <summary>A dimension read from its Dim element; Nothing for an element without a name.</summary>
    Public Shared Function FromXMLNode(vNode As System.Xml.Linq.XElement) As iDimension
        If vNode.Attribute(gcName) Is Nothing Then Return Nothing
        Return New iDimension With {.Name = vNode.Attribute(gcName).Value, .Value = If(vNode.Attribute(gcValue) Is Nothing, "", vNode.Attribute(gcValue).Value)}
    End Function
End Class
