' Two mutable data holders with no logic; each property starts at False, zero or an empty string.
Namespace WkbData
	Public Class GetSourceWkbMetadata
		Public Property Opened() As Boolean = False
		Public Property IsConflictFileOpen() As Boolean = False
		''' <summary>
		''' Defaults to empty rather than Nothing, so string calls on it don't fail.
		''' </summary>
		Public Property BlankWkbName() As String = ""
		Public Property LocateResult() As Integer = 0
	End Class

	Public Class XlStateData
		Public Property Calc() As Integer = 0
		Public Property DisplayAlerts() As Boolean = False
		Public Property CalculateBeforeSave() As Boolean = False
		Public Property ChangedCalcs() As Boolean = False
	End Class
End Namespace
