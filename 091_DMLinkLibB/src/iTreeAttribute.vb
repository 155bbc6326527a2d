''' <summary>
''' Name and text for a tree node given by NodeTreeUID; Text starts empty.
''' </summary>
Public Class iTreeAttribute

    Public NodeTreeUID As String
    Public Name As String
    Public Text As String = ""

End Class
