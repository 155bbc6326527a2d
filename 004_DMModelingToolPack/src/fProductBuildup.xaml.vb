' Partial picker window that supplies a decimal count and an Excel application wrapper around the
' shared host application. The count comes from a current-user registry value whose name joins the
' form prefix, the registry mode string and a setting suffix; when that value is absent, Mode
' chooses a default.
Imports BrataRex.AuxTools
Imports DMInterfaces
Imports System.Windows.Controls
Imports EvtaTra.UIControls


Partial Public Class fProductBuildup
	Inherits RefCellPickerWindow
	'-----------------------------------------------------------------------------------------------------------------------------------------------
	'   INTERFACE METHODS AND PROPERTIES
	'-----------------------------------------------------------------------------------------------------------------------------------------------
	Public Mode As Long
	Public ProjStart As Microsoft.Office.Interop.Excel.Range

#Region " DMRef Properties "
	''' <summary>
	''' Returns the stored value when the lookup reports it exists; with dmRegMode "A", the name
	''' looked up is "zzfProductBuildup_ADecimals2".
	''' </summary>
	Private ReadOnly Property Decimals2 As Long
		Get
			Dim intValToReturn As Long
			Dim intRegVal As Long
			If Not oDMVBLib.iProduct().DMProductRegKeyValueExists(dmRegFormPrefix & dmRegMode & dmRegDecimals2, intRegVal, False, "ModelingToolPack", oDMVBLib.iConst(False).HKEY_CURRENT_USER) Then
				' Fallback: Mode 0 or 2 gives 1, Mode 1 gives 2, and any other Mode leaves 0.
				Select Case Mode
					Case 0, 2
						intValToReturn = 1
					Case 1
						intValToReturn = 2
				End Select
			Else
				intValToReturn = intRegVal
			End If
			Return intValToReturn
		End Get
	End Property

#End Region
#Region " Form Members "
#Region " Dmreg "

	''' <summary>
	''' Decimals2 puts this between the prefix and the suffix, so each mode string reads its own
	''' stored value.
	''' </summary>
	Private dmRegMode As String
	Private Const dmRegFormPrefix As String = "zzfProductBuildup_"
	Private Const dmRegLabel1 As String = "Label1"
	Private Const dmRegLabel2 As String = "Label2"
	Private Const dmRegDefaultValue As String = "DefaultValue"
	Private Const dmRegNumFormat1 As String = "NumFormat1"
	Private Const dmRegDecimals1 As String = "Decimals1"
	Private Const dmRegNumFormat2 As String = "NumFormat2"
	Private Const dmRegDecimals2 As String = "Decimals2"

#End Region
#Region " Win32 "
#End Region

#End Region
#Region " Form Methods/Events "

    Public Overrides Function CreateExcelAppAbstraction() As BelreVo.Utilities.Office.Excel.ExcelApplication
        Return New BelreVo.Utilities.Office.Excel.ExcelApplication(mShared.HostApp)
    End Function

#End Region
End Class
