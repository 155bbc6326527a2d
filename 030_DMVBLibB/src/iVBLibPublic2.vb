''' <summary>
''' Declares no members, so the class carries no behavior of its own.
''' </summary>
Public Class iVBLibPublic2


End Class
