''' <summary>
''' Declares no members, so only what Object provides is available.
''' </summary>
Public Class iGlobal

End Class
