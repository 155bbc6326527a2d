' Identifies one cell of a PowerPoint table by its table shape, row and column, so that cells can
' be compared and used as hash keys. The cell's own shape is fetched once, at construction.
Imports System.Diagnostics.CodeAnalysis

Namespace DMPresLinkPPT
    Friend Class CellShape
        Implements IEquatable(Of CellShape)

        Public ReadOnly TableShape As Microsoft.Office.Interop.PowerPoint.Shape
        Public ReadOnly Shape As Microsoft.Office.Interop.PowerPoint.Shape
        Public ReadOnly TableRowIndex As Integer
        Public ReadOnly TableColIndex As Integer

        Sub New(ByVal newTableShape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal rowIndex As Integer, ByVal colIndex As Integer)
            ' PowerPoint's Table.Cell uses 1-based indices. An out-of-range row or column throws
            ' here, before any field is assigned.
            Shape = newTableShape.Table.Cell(rowIndex, colIndex).Shape
            TableShape = newTableShape
            TableRowIndex = rowIndex
            TableColIndex = colIndex
        End Sub

        Public Overloads Function Equals(ByVal otherCell As CellShape) As Boolean Implements IEquatable(Of CellShape).Equals
            If (otherCell Is Nothing) Then
                Return False
            End If

            If (Object.ReferenceEquals(otherCell, Me)) Then
                Return True
            End If

            ' Equality uses the reference identity of the table shape plus both indices. Shape is
            ' not compared, so two instances built from the same table and cell are equal.
            Return (Object.ReferenceEquals(Me.TableShape, otherCell.TableShape) _
                    AndAlso Me.TableRowIndex = otherCell.TableRowIndex _
                    AndAlso Me.TableColIndex = otherCell.TableColIndex)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As CellShape = TryCast(obj, CellShape)

            If other Is Nothing Then
                Return False
            Else
                Return Equals(other)
            End If
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' FNV-style mixing starts from the offset basis, then multiplies by the prime and
            ' masks to 31 bits before each Xor. This keeps every Long product in range and keeps
            ' the final CInt from overflowing. A null TableShape contributes 0.
            Dim hash As ULong = 2166136261UL
            Dim tableShapeHash As Integer

            If Me.TableShape IsNot Nothing Then
                tableShapeHash = Me.TableShape.GetHashCode()
            End If

            Return CInt((((CLng(hash) * 16777619L And 2147483647L) Xor tableShapeHash) * 16777619L And 2147483647L Xor Me.TableRowIndex) * 16777619L And 2147483647L Xor Me.TableColIndex)
        End Function
    End Class
End Namespace
