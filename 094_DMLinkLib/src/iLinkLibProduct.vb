''' <summary>
''' Holds two private string fields, gCodeName and gName, with no other members.
''' </summary>
Public Class iLinkLibProduct
	Private gCodeName As String
	Private gName As String
	
End Class
