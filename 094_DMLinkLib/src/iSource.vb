''' <summary>
''' Declares the public iSource class, which has no members.
''' </summary>
Public Class iSource
End Class
