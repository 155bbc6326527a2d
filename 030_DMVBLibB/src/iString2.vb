''' <summary>
''' An empty public class; it declares no members.
''' </summary>
Public Class iString2


        
End Class
