' Groups the text formats of a line, its prefix and its bullet with the prefix text; the
' constructor creates all three format objects.
Namespace DMPresLinkPPT

	Public Class cLineFormatInfo

		Public Sub New()
			LineFormat = New cTextFormatInfo
			PrefixFormat = New cTextFormatInfo
			BulletFormat = New cBulletFormatInfo
		End Sub

		Public LineFormat As cTextFormatInfo
		Public PrefixFormat As cTextFormatInfo
		Public BulletFormat As cBulletFormatInfo
		Public PrefixText As String

	End Class

End Namespace
