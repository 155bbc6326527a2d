' Represents one linked item in PowerPoint, which is either a text link (gTextLink set) or a shape
' link (gShapeLink). IsTextLink decides which of the two every member delegates to: shape, text
' range, source landmark, selection tests, selecting and equality. The source file name, path and
' last update time are read from whichever link's SrcLM is active. For a text link placed in a
' table, the item exposes a warning text and can show a warning dialog. That dialog is owned by
' the Excel or PowerPoint window and has a check box that suppresses later warnings.
Imports DMVBLibB.iConst2
Imports EvtaTra.Utilities
Imports BelreVo.Utilities.Office
Imports BelreVo.Utilities.Office.PowerPoint.Interfaces
Imports BelreVo.Utilities.Atlas
Imports Microsoft.Office.Interop
Imports System
Imports Logger = EvtaTra.Utilities.Logger

Namespace DMPresLinkPPT

	Partial Public Class cLinkItem
		Implements DMVBLibB.iLinkItem
		Implements IPowerPointLinkedItem

		Dim gShapeLink As cShapeLink

		Dim gTextLink As cTextLink
        ''' <summary>
        ''' Counts only while a text link exists; IsTableTextLink ANDs it with IsTextLink.
        ''' </summary>
        Dim gIsTableTextLink As Boolean
		Private Function GetLinkedTextRange() As PowerPoint.TextRange Implements IPowerPointLinkedItem.GetLinkedTextRange
			If IsTextLink() Then
				Return gTextLink.TextRange
			Else
				Return Nothing
			End If
		End Function

		Private Function GetShape() As PowerPoint.Shape Implements IPowerPointLinkedItem.GetShape
			If IsTextLink() Then
				Return gTextLink.Shape
			End If

			' Shape-link branch; reached only when gTextLink is Nothing.
			Return gShapeLink.Shape
		End Function

		Private Function IsTextLink() As Boolean Implements IPowerPointLinkedItem.IsTextLink
			Return gTextLink IsNot Nothing
		End Function

		''' <summary>
		''' The source landmark of the text link when there is one, else of the shape link.
		''' </summary>
		Public ReadOnly Property SrcLM As DMVBLibB.iSrcLM
			Get
				Return If(IsTextLink(), gTextLink.SrcLM, gShapeLink.SrcLM)
			End Get
		End Property

		Public ReadOnly Property Shape As PowerPoint.Shape
			Get
				Return GetShape()
			End Get
		End Property
        Private ReadOnly Property IsTableTextLink As Boolean
            Get
                Return IsTextLink() AndAlso gIsTableTextLink
            End Get
        End Property
        Private ReadOnly Property Type As String Implements ILinkedItemInfo.Type
            Get
                ' The numeric ShapeType is cast to LinkedItemCategory to look up its display name.
                Return LinkedItemUtilities.GetDescriptiveTypeName(CType(ShapeType(), LinkedItemCategory))
            End Get
        End Property

        Private ReadOnly Property SourceFile As String Implements ILinkedItemInfo.SourceFile
            Get
                Return SrcLM.FileName
            End Get
        End Property

        Private ReadOnly Property SourceFilePath As String Implements ILinkedItemInfo.SourceFilePath
            Get
                Return SrcLM.Path
            End Get
        End Property

        Private ReadOnly Property LastUpdated As String Implements ILinkedItemInfo.LastUpdated
            Get
                Return SrcLM.LastUpdate
            End Get
        End Property

        Private ReadOnly Property WarningMsg As String Implements ILinkedItemInfo.WarningMsg
            Get
                ' Only table text links carry a warning; every other item returns Nothing.
                Return If(IsTableTextLink, oDMVBLib.iConst2.dmWarningSelectingLinkedTextInPowerPointTable, Nothing)
            End Get
        End Property

        ''' <summary>
        ''' Two items match only when both are text links or both are shape links and the underlying
        ''' links agree. Any argument that is not a cLinkItem gives False.
        ''' </summary>
        Private Function IsSameAs(ByVal vlinkItem As ILinkedItem) As Boolean Implements ILinkedItem.IsSameAs
            On Error GoTo ErrHandler
            Dim linkItem As cLinkItem = TryCast(vlinkItem, cLinkItem)
            If linkItem Is Nothing Then Return False

            If IsTextLink() Then
                If linkItem.IsTextLink() Then
                    Return gTextLink.IsSameAs(linkItem.gTextLink)
                Else
                    Return False
                End If
            Else
                If linkItem.IsTextLink() = False Then
                    Return gShapeLink.IsSameAs(linkItem.gShapeLink)
                Else
                    Return False
                End If
            End If
            Exit Function
' After logging, the function ends without assigning a result, so an error yields False.
ErrHandler:
            Logger.LogError(Err.Description)
        End Function

        ''' <summary>
        ''' Any exception from the text link is logged and swallowed, including the one raised when
        ''' this item has no text link.
        ''' </summary>
        Public Sub AssignTextRange(ByVal textRange As PowerPoint.TextRange)
            Try
                gTextLink.SetTextRange(textRange)
            Catch ex As Exception
                Logger.LogError("Failed to assign text range")
            End Try
        End Sub

		Public Sub ClearTextRange()
			gTextLink.ClearTextRange()
		End Sub

		''' <summary>
		''' A text link asks its text range; a shape link is selected when its shape is among the
		''' selected shapes.
		''' </summary>
		Public Function IsSelected() As Boolean Implements IPowerPointLinkedItem.IsSelected
			If IsTextLink() Then Return gTextLink.IsSelected()
			Try
				' A shape link counts as selected when a selected shape has the same Id. If
				' reading the selection throws, the error is logged and the method falls through
				' to False.
				For Each selectedShape As PowerPoint.Shape In HostApp.ActiveWindow.Selection.ShapeRange
					If selectedShape.Id = gShapeLink.Shape.Id Then Return True
				Next
			Catch ex As Exception
				Logger.LogError(ex.Message)
			End Try
			Return False
		End Function

		Public Sub SelectIt() Implements ILinkedItem.SelectIt
			If IsTextLink() Then
				gTextLink.SelectIt()
			Else
				gShapeLink.Shape.Select()
			End If
		End Sub

        Public Sub ShowWarningMsgIfNeccessary(fromXL As Boolean)
            ' The dialog appears only for table text links, and only while the user has not
            ' suppressed the warning.
            If (IsTableTextLink AndAlso SuppressWarningOnExportCellAsTextToTable() = False) Then
                Dim hwnd As IntPtr = GetCallingAppHandle(fromXL)
                ' Without an owner window no dialog is shown; the failure is only logged.
                If (hwnd = IntPtr.Zero) Then
                    Logger.LogError("Failed to show warning message")
                    Return
                End If
                Dim diagnosisResult = CustomDialog.ShowDialogWithChkBox("BelreVo", oDMVBLib.iConst2.dmWarningExportingCellAsTextToPowerPointTable, Nothing, IconType.Warning, 0UI, 0UI, "Don't show this message again.", False, True, True, hwnd)
                ' A checked box stores the suppression, so later calls skip the dialog.
                If (diagnosisResult.IsCheckBoxChecked) Then
                    SetSuppressWarningOnExportCellAsTextToTable(True)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns Excel's window handle when asked for it, otherwise the PowerPoint host's HWND.
        ''' Any failure gives IntPtr.Zero, which ShowWarningMsgIfNeccessary treats as no owner.
        ''' </summary>
        Private Function GetCallingAppHandle(getExcelHandle As Boolean) As IntPtr
            Try
                If (getExcelHandle) Then
                    ' The ExcelStatus is disposed as soon as the handle has been read.
                    Using status As New ExcelStatus()
                        Dim hwnd As Integer = DirectCast(status.ExcelAppReference, Excel.Application).Hwnd
                        Return New IntPtr(hwnd)
                    End Using
                Else
                    Return New IntPtr(HostApp.HWND)
                End If
            Catch
                Logger.LogError("Failed to get handle of calling app")
                Return IntPtr.Zero
            End Try
        End Function

		Public TopToUse As Single
		Public LeftToUse As Single

	End Class

End Namespace
