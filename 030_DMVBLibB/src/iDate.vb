''' <summary>
''' A class with no members beyond a constructor that calls the Object constructor.
''' </summary>
Public Class iDate
    Sub New()
        MyBase.New()
    End Sub
End Class
