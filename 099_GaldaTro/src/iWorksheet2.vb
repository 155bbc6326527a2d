''' <summary>
''' Declares no members; mDOM keeps a field of this type.
''' </summary>
Public Class iWorksheet2
End Class
