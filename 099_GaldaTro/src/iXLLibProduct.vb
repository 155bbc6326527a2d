''' <summary>
''' Holds two private name strings and a public UndoRedoIF object, nothing more.
''' </summary>
Public Class iXLLibProduct
    Private gCodeName As String
    Private gName As String

    Public UndoRedoIF As Object
End Class
