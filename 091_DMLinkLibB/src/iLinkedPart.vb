Imports System.Runtime.CompilerServices
Imports SDMUtilities

''' <summary>
''' This class stores the information for a Linked Part
''' </summary>
Partial Public Class iLinkedPart

    Public Source As iSource

    Public Enum LinkedPartType
		''' <summary>
		''' Normal is 0, so a new part is Normal until set.
		''' </summary>
		Normal
		Context
		Limbo
		''' <summary>A comment's or context link's part: the context part.</summary>
		dmCommentOrContextPart = Context
	End Enum

	Public CurrentValue As Object
	Private _partType As LinkedPartType
	Private _instance As Integer

#Region " XML Constants "

	Private Const gcLinkedPart As String = "Prt"
	Private Const gcPartValue As String = "V"
	Private Const gcPartInstance As String = "I"
	Private Const gcPartType As String = "T"
	Private Const gcSource As String = "Src"

#End Region

	Public Property Instance As Integer
		Get
			 Instance = _instance
		End Get
		Set(vInstance As Integer)
			 _instance = vInstance
		End Set
	End Property

	Public Property PartType As LinkedPartType
		Get
			 PartType = _partType
		End Get
		Set(vPartType As LinkedPartType)
			 _partType = vPartType
		End Set
	End Property

	Public Function LoadFromXMLStr(Optional vXML As String = "", Optional vFileFullName As String = "") As Boolean

		' The result starts False, and the error label is also the normal end, so only a
		' successful LoadFromXMLNode leaves it True.
		LoadFromXMLStr = False
		On Error GoTo LoadFromXMLStrErr        ' File does not exist?  
		' The reader is shared module state and must be cleared before loading.
		oDMVBLib.iXML.ClearAll()
		If oDMVBLib.iXML.GetTopXMLNode(vFileFullName, vXML, dmXMLVersionLinkLib) _
			Is Nothing Then
			GoTo LoadFromXMLStrErr
		Else
			oDMVBLib.iXML.WNode(gcLinkedPart)
			If LoadFromXMLNode(oDMVBLib.iXML.oNode) Then LoadFromXMLStr = True
		End If

LoadFromXMLStrErr:
	End Function


	''' <summary>
	''' Reads the part (the Prt element: its value V, instance I, type T and its source Src).
	''' </summary>
	Public Function LoadFromXMLNode(ByVal vNode As System.Xml.Linq.XElement) As Boolean
		If vNode Is Nothing Then Return False
		Dim xml = oDMVBLib.iXML
		CurrentValue = xml.GAttr(gcPartValue, vNode)
		_instance = CInt(Val(xml.GAttr(gcPartInstance, vNode)))
		_partType = CType(CInt(Val(xml.GAttr(gcPartType, vNode))), LinkedPartType)
		Dim sourceNode = vNode.Element(gcSource)
		If sourceNode IsNot Nothing Then
			Source = New iSource
			If Not Source.LoadFromXMLNode(sourceNode) Then Return False
		End If
		Return True
	End Function
End Class
