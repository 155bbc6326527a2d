Partial Public Class fChangePassword

    Public Password As String

End Class
