' Pairs a source file type code with its display text, looked up once when constructed.
Namespace DMPresLinkPPT

Public Class SourceTypeItem
	Public Property FileType As Integer
	Public Property DisplayName As String

	Public Sub New(fileType As Integer)
		Me.FileType = fileType
		Me.DisplayName = mPL.DMSrcTypeStr(fileType)
	End Sub
End Class

End Namespace
