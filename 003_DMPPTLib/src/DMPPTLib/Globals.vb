' Declares an empty class in the library namespace, with no members.
Namespace DMPPTLib
Public Class Globals

End Class
End Namespace
