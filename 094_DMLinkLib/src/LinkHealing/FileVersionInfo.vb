' Immutable record of one file's name, basename and last-modified time, which can only be
' constructed within this assembly.
Namespace LinkHealing

	Public Class FileVersionInfo
		Public ReadOnly Property Filename As String
		Public ReadOnly Property Basename As String
		Public ReadOnly Property LastModified As Date

		Friend Sub New(filename As String, basename As String, lastModified As Date)
			Me.Filename = filename
			Me.Basename = basename
			Me.LastModified = lastModified
		End Sub
	End Class

End Namespace
