' Forwards Range, Evaluate and International to a wrapped Excel Application through overridable
' methods, so a subclass can replace each call. The parameterless constructor leaves the
' application unset, so the base methods only work when overridden.
Imports Microsoft.Office.Interop.Excel

Namespace Precedents
Friend Class ExcelApplicationProxy

    Private _application As Application

    Public Sub New(app As Application)
        _application = app
    End Sub

    Friend Sub New()
        ' for mocking
    End Sub

    Public Overridable Function [Range](cell1 As Object) As Range
        Return Me._application.Range(cell1)
    End Function

    Public Overridable Function Evaluate(expression As Object) As Object
        Return Me._application.Evaluate(expression)
    End Function

    Public Overridable Function International(value As Object) As Object
        Return Me._application.International(value)
    End Function
End Class
End Namespace
