Option Explicit On

''' <summary>
''' Declares no members, so it provides only the type name.
''' </summary>
Public Class iSort
    
End Class
