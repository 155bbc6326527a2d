' One step on the way to a source: a method code and an ordered Dimensions collection, read from
' and written to a Stp element. A dimension that iDimension.FromXMLNode can read is stored under
' its name; any other dimension is kept as its text. LoadFromXMLStr resets the shared XML reader,
' positions it on Stp, and lets LoadFromXMLNode read the reader's current node.
Partial Public Class iStep

    ''' <summary>
    ''' Holds an iLinkLibConst.dmStepMethod value. A missing M attribute reads as 0 through Val.
    ''' </summary>
    Public StepMethod As Integer
    Public Dimensions As Microsoft.VisualBasic.Collection

#Region " XML Constants "

    Private Const gcDims As String = "Dims"
    Private Const gcMethod As String = "M"

#End Region

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    Public Function LoadFromXMLStr(vXML As String) As Boolean

        On Error GoTo LoadFromXMLStrErr      ' File does not exist?  
        oDMVBLib.iXML.ClearAll()
        If oDMVBLib.iXML.GetTopXMLNode("", vXML, dmXMLVersionLinkLib) Is Nothing Then
            GoTo LoadFromXMLStrErr
        Else
            oDMVBLib.iXML.WNode(dmXMLStep)
            ' Nothing makes LoadFromXMLNode read the node that WNode has just selected.
            If LoadFromXMLNode(Nothing) Then LoadFromXMLStr = True : GoTo LoadFromXMLStrExit
        End If

LoadFromXMLStrErr:
        LoadFromXMLStr = False
LoadFromXMLStrExit:
    End Function


    Private Sub Class_Initialize_Renamed()
        Dimensions = New Microsoft.VisualBasic.Collection
    End Sub

    ''' <summary>
    ''' Reads the step (the Stp element: its method M, its dimensions under Dims) from the node,
    ''' or from the reader's current node.
    ''' </summary>
    Public Function LoadFromXMLNode(ByVal vNode As System.Xml.Linq.XElement) As Boolean
        If vNode Is Nothing Then vNode = oDMVBLib.iXML.oNode
        If vNode Is Nothing Then Return False
        StepMethod = CInt(Val(oDMVBLib.iXML.GAttr(gcMethod, vNode)))
        Dimensions = New Microsoft.VisualBasic.Collection
        Dim dims = vNode.Element(gcDims)
        If dims IsNot Nothing Then
            For Each dimNode In dims.Elements()
                Dim lDimension = iDimension.FromXMLNode(dimNode)
                If lDimension Is Nothing Then
                    Dimensions.Add(dimNode.Value)
                Else
                    ' Two dimensions with the same name make Add throw. Under LoadFromXMLStr's On
                    ' Error, that turns the whole load into False.
                    Dimensions.Add(lDimension, lDimension.Name)
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>The step as its Stp element (its method, its dimensions' values under Dims), as LoadFromXMLNode reads it.</summary>
    Public Function ToXMLNode() As System.Xml.Linq.XElement
        Dim lDims As New System.Xml.Linq.XElement(gcDims)
        For Each lDimension In Dimensions
            ' A text dimension is written as a Dim element that holds its text.
            lDims.Add(If(TypeOf lDimension Is iDimension, CType(lDimension, iDimension).ToXMLNode(), New System.Xml.Linq.XElement("Dim", CStr(lDimension))))
        Next
        Return New System.Xml.Linq.XElement("Stp", New System.Xml.Linq.XAttribute(gcMethod, StepMethod), lDims)
    End Function
End Class
