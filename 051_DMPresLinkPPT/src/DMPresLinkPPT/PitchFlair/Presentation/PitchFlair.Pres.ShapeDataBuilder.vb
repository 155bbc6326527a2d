' Turns PowerPoint shapes into ShapeData property bags of ID, name, text and position. One factory
' method handles free-standing shapes and the other handles shapes inside a table cell. A cell
' takes its ID and name from its table plus a row and column suffix, while its text and geometry
' come from the cell's own shape.
Imports Microsoft.Office.Interop.PowerPoint
Imports DMPresLinkPPT.Utils
Imports DMPresLinkPPT.PitchFlair.Inputs
Imports BelreVo.Office.Productivity.Core.Clients.PitchFlair.Models

Namespace DMPresLinkPPT.PitchFlair.Presentation

    Public NotInheritable Class ShapeDataBuilder

        Public Shared Function FromShape(ByVal shape As Shape) As ShapeData
            Return New GenericShapeData(shape)
        End Function

        Public Shared Function FromShapeWithinTable(ByVal shape As Shape, ByVal parentTable As Shape, ByVal rowIndex As Integer, ByVal colIndex As Integer) As ShapeData
            Return New WithinCellShapeData(shape, parentTable, rowIndex, colIndex)
        End Function

        Public Class GenericShapeData
            Inherits ShapeData

            Public Sub New(ByVal shape As Shape)
                ' Each value is passed to SafeAddProp as a function rather than read here.
                SafeAddProp("ID", Function() TryGetShapeId(shape))
                SafeAddProp("Name", Function() shape.Name)
                SafeAddProp("Text", Function() TryGetTextFromShape(shape))
                SafeAddProp("Top", Function() shape.Top)
                SafeAddProp("Left", Function() shape.Left)
                SafeAddProp("Height", Function() shape.Height)
                SafeAddProp("Width", Function() shape.Width)
            End Sub
        End Class

        Public Class WithinCellShapeData
            Inherits ShapeData

            Public Sub New(ByVal shape As Shape, ByVal parentTable As Shape, ByVal rowIndex As Integer, ByVal colIndex As Integer)
                ' For row 2, column 3 of a table whose ID is 7, ID becomes "7:2:3".
                ' ShapeDataCollectionBuilder parses the part before the first colon to regroup
                ' cells by table.
                Dim idSuffix As String = $":{rowIndex}:{colIndex}"
                SafeAddProp("ID", Function() TryGetShapeId(parentTable).ToString() & idSuffix)
                SafeAddProp("Name", Function() $"{parentTable.Name}{idSuffix}")
                SafeAddProp("Text", Function() TryGetTextFromShape(shape))
                SafeAddProp("Top", Function() shape.Top)
                SafeAddProp("Left", Function() shape.Left)
                SafeAddProp("Height", Function() shape.Height)
                SafeAddProp("Width", Function() shape.Width)
            End Sub
        End Class
    End Class
End Namespace
