' Serializable record of one shape's Name and DM shape name. The empty constructor serves JSON
' deserialization, and the other reads both values from a live shape.
Imports DMLinkLib
Imports Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT
Public Class StandardShapeInfo

#Region "Constructor"
    Public Sub New()

    End Sub

    Public Sub New(vShape As Shape)
        Name = vShape.Name

        DMShapeName = DMPPTLib.iPPTShape.GetDMShapeName(vShape)
    End Sub

#End Region


#Region "Public Properties"
    Public Property DMShapeName As String
    Public Property Name As String
#End Region

End Class
End Namespace
