' Holds link-library constants and settings. The default property and the temp-document path come
' from mConst and mDom, while currency symbols and picture font colour are read from and written
' to the RalroMex/PresLink section of DefaultSettingsConnector. ValidSpecialSymbolsForCurrency
' builds on CurrencyCharacters, and errors in either fall back to an empty list.
Imports EvtaTra.Utilities

Public Class iLinkLibConst
	Public Enum dmResolveLMAppliesTo
		dmResolveLMAppliesToMeOnly = 0
		dmResolveLMAppliesToEntireFile = 1
		dmResolveLMAppliesToAll = 2  '9/3/04; upgrade legacy FirstLinks
	End Enum
	
	Public Const dmRegPictureFontColor As String = "PictureFontColor"
	
	Default Public ReadOnly Property ExportSuccessMsg(ByVal vTargetApp As String) As String
		Get
			Return mConst.ExportSuccessMsg(vTargetApp)
		End Get
	End Property

	Public ReadOnly Property FileTempDOCFullName() As String
		Get
			FileTempDOCFullName = mDom.oDMVBLib.iFileLocations.PresLinkFolderCache & "\" & TempWordDocName
		End Get
	End Property
	
	Public Const TempWordDocName As String = "Temp.docx"
	
	Public ReadOnly Property ValidSpecialSymbolsForCurrency() As List(Of String)
		Get
			Try

				' For example, a CurrencyChrs setting of "$,€" yields $, €, then ".", ",", "(" and
				' ")".
				Dim vValidSpecialSymbolsForCurrency As New List(Of String)(CurrencyCharacters.Select(Function(s) s.ToString(System.Globalization.CultureInfo.InvariantCulture)))
				vValidSpecialSymbolsForCurrency.AddRange(New String() {".", ",", "(", ")"})
				Return vValidSpecialSymbolsForCurrency

			Catch Except As Exception
				Logger.LogError(Except)
			End Try
			Return New List(Of String)
		End Get
	End Property
	
	Public ReadOnly Property CurrencyCharacters() As List(Of String)
		Get
			Try
				Dim vCurrencyCharacters = DMVBLibB.DefaultSettingsConnector.Instance.GetValue("RalroMex/PresLink", "CurrencyChrs")
				If Not String.IsNullOrWhiteSpace(vCurrencyCharacters) Then
					' Split keeps spaces, so "$, €" gives "$" and " €". A blank or missing setting
					' skips this and returns an empty list.
					Return Split(vCurrencyCharacters, ",").ToList()
				End If
			Catch Except As Exception
				Logger.LogError(Except)
			End Try

			Return New List(Of String)

		End Get
	End Property

	''' <summary>
	''' The font colour of imported pictures (SetPictureFontColor), dmColorUnchanged when none was set.
	''' </summary>
	Public Function PictureFontColor() As Integer
		Dim lValue = DMVBLibB.DefaultSettingsConnector.Instance.GetValue("RalroMex/PresLink", dmRegPictureFontColor)
		' Non-numeric or missing values fall back to dmColorUnchanged, so storing non-numeric text
		' through SetPictureFontColor reads back as that default.
		If IsNumeric(lValue) Then Return CInt(lValue)
		Return DMVBLibB.mConst.dmColorUnchanged
	End Function

	Public Sub SetPictureFontColor(vVal As String)
		Call DMVBLibB.DefaultSettingsConnector.Instance.SetValue("RalroMex/PresLink", dmRegPictureFontColor, vVal)
	End Sub
End Class
