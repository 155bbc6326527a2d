' Marks a span of a comment's text by its start and length, and bolds that span once the text sits
' in a comment's text frame.
Namespace Comments
    Public Class Interval
        Private ReadOnly _start As Integer
        Private ReadOnly _length As Integer

        Public Sub New(vStart As Integer, vLength As Integer)
            _start = vStart
            _length = vLength
        End Sub

        Public Sub ApplyBold(targetTextFrame As Microsoft.Office.Interop.Excel.TextFrame, startingOffset As Integer)
            ' For example, startingOffset 10 with an interval of (0, 4) selects Characters(10, 4).
            targetTextFrame.Characters(startingOffset + _start, _length).Font.Bold = True
        End Sub
    End Class
End Namespace
