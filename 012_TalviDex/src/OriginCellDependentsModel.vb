' Pairs an origin cell with a list of ranges that depend on it; the list starts empty and is
' handed out by reference, so callers fill it through the Dependents property.
Imports Microsoft.Office.Interop

Public Class OriginCellDependentsModel
    Public Sub New(originCell As Excel.Range)
        _OriginCell = originCell
        _Dependents = new List(Of Excel.Range)
    end sub

    Private _OriginCell As Excel.Range
    Public ReadOnly Property OriginCell As Excel.Range
        Get
            Return _OriginCell
        End Get
    End Property

    Private _Dependents As List(Of Excel.Range)
    Public ReadOnly Property Dependents As List(Of Excel.Range)
        Get
            Return _Dependents
        End Get
    End Property
End Class
