''' <summary>
''' Declares no members.
''' </summary>
Public Class iGUID
End Class
