' Applies a row/column style toggle to an Excel range, using the two styles chosen in the combo
' boxes and looked up in the user settings' style collection.
Imports System.Windows
Imports System.Windows.Controls
Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop

Namespace VbaForms
Partial Public Class fCreateRowColumnStyle
	Inherits CompatibleWindow


	Private ReadOnly gUserSettings As cUserSettings
	Private bSaveAsNew As Boolean
	Private bInitialized As Boolean
	Friend Style As cRowColumnStyle
	Friend NewStyle As cRowColumnStyle
	Private Const dmRowColumnStyleNone As String = "None"

	''' <summary>
	''' Returns False instead of throwing when the range is Nothing or any step fails, logging the
	''' error either way.
	''' </summary>
	Private Function ApplyToRange(ByVal vToRange As Excel.Range, ByVal vStyleOrientation As cRowColumnStyleToggle.Orientation) As Boolean
		Try
			If vToRange Is Nothing Then
				Logger.LogError("No range was passed into this function.")
				Return False
			End If

			' If either combo box has no selection, or the style name is unknown, the lookup
			' throws and the Catch below returns False.
			Dim DummyRowColumnStyleToggle As New cRowColumnStyle(
				  "Dummy",
				 gUserSettings.Styles.Item(QAcmbFirstStyle.SelectedItem.ToString()),
				 gUserSettings.Styles.Item(QAcmbSecondStyle.SelectedItem.ToString()),
				 0)

			DummyRowColumnStyleToggle.Apply(New StyleInformation(vToRange, 0, vStyleOrientation))
			Return True
		Catch exception As Exception
			Logger.LogError(exception)
			Return False
		End Try
	End Function

End Class
End Namespace
