Imports DMCoiCom_NET
Imports DMVBLibB_NET
Imports DMXLLibB_NET
Imports DMUtilities
Imports DMCommandsVbaLib
Imports StringExtensionLibrary
Imports EvtaTra.Utilities

Module FormulaEditor
	''' <summary>
	''' Represents an object that temporarily turns the NumLock off. When the object is disposed,
	''' the NumLock is turned back on if necessary.
	''' </summary>
    Private Class NumLockHandler
		Implements IDisposable

        Private _needToTurnNumLockBackOn As Boolean

		Public Sub New()
			' Pressing the key toggles Num Lock, so it is sent only when on; the flag lets Dispose
			' press it once more to restore it.
			If IsNumLockOn() Then
				KeyboardSendInput.TrySendKeyPress(VbKeys.VK_NUMLOCK)
				_needToTurnNumLockBackOn = True
			End If
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			If _needToTurnNumLockBackOn Then KeyboardSendInput.TrySendKeyPress(VbKeys.VK_NUMLOCK)
		End Sub

		''' <summary>
		''' Get if the Num Lock is on
		''' </summary>
		Private Function IsNumLockOn() As Boolean
			Dim numLockState As Short
			Try
				numLockState = Win.GetKeyState(VbKeys.VK_NUMLOCK)
			Catch ex As Exception
				Logger.LogError("Failed to get key state.", ex)
			End Try
			' If GetKeyState throws, the state stays 0 and Num Lock counts as off, so nothing is
			' pressed now or on Dispose.
			Return numLockState <> 0
		End Function
	End Class

    ''' <summary>
    ''' Puts Excel's active cell into edit mode (F2), with Num Lock left as the user had it.
    ''' </summary>
    Public Sub OpenFormulaEdit()
        Using numLock As New NumLockHandler()
            mDOM.HostApp.SendKeys("{F2}")
        End Using
    End Sub
End Module
