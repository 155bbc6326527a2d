' Reads and writes a paragraph's left and first-line indents through late-bound TextFrame2 calls
' on the given shape, and logs failures instead of throwing them.
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
Public Class IndentMappingUnsafeHelper

	''' <summary>
	''' Returns False when any late-bound step fails, such as a bad paragraphIndex, and result then
	''' keeps whatever value it had before.
	''' </summary>
	Public Shared Function GetIndentFromParagraph(ByVal targetShape As Object, ByVal paragraphIndex As Integer, ByRef result As IndentSetting) As Boolean
		Try
			Dim paragraphFormat As Object = targetShape.TextFrame2.TextRange.Paragraphs(paragraphIndex).ParagraphFormat
			Dim leftIndentPoints As Double = paragraphFormat.LeftIndent
			Dim firstLineIndentPoints As Double = paragraphFormat.FirstLineIndent
			result = New IndentSetting(firstLineIndentPoints, leftIndentPoints)
			Return True
		Catch ex As Exception
			Logger.LogError("Failed to get indent value from the target paragraph.", ex)
			Return False
		End Try
	End Function

	Public Shared Sub SetIndentToParagraph(ByVal targetShape As Object, ByVal paragraphIndex As Integer, ByVal indent As IndentSetting)
		Try
			Dim paragraphFormat As Object = targetShape.TextFrame2.TextRange.Paragraphs(paragraphIndex).ParagraphFormat
			paragraphFormat.LeftIndent = indent.LeftIndent
			' If setting FirstLineIndent fails, the LeftIndent written on the line above stays
			' applied and only the error is logged.
			paragraphFormat.FirstLineIndent = indent.FirstLineIndent
		Catch ex As Exception
			Logger.LogError("Failed to set indent value to the target paragraph.", ex)
		End Try
	End Sub
End Class
End Namespace
