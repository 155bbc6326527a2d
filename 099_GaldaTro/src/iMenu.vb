' Finds Excel's Undo control on the command bars by its control id and reads the text of items in
' such a list. Lookups and reads do not throw to the caller: a missing host, a missing control or
' any failure gives Nothing or an empty string.
Imports Microsoft.Office.Interop
Imports System.Reflection
Imports EvtaTra.Utilities
Imports GaldaTro.iXLLibPublic

Public Class iMenu
    ' File Menu
    Private Const gcMenuWksBarName As Integer = 1
    Private Const gcMenuChartBarName As Integer = 2

    Private Const gcFileMenuID As Integer = 30002
    Private Const gcEditMenuID As Integer = 30003
    Private Const gcViewMenuID As Integer = 30004
    Private Const gcInsertMenuID As Integer = 30005
    Private Const gcFormatMenuID As Integer = 30006
    Private Const gcToolsMenuID As Integer = 30007
    Private Const gcDataMenuID As Integer = 30011
    Private Const gcWindowMenuID As Integer = 30009
    Private Const gcHelpMenuID As Integer = 30010
    Private Const gcFileNewBtnID As Integer = 18
    Private Const gcUndoBtnID As Integer = 128
    Private Const gcRedoBtnID As Integer = 129

    Private gPopup As Object
    <DebuggerStepThrough()> _
    Private Function GetUndoOrRedoButton(ByVal id As Integer) As Microsoft.Office.Core.CommandBarComboBox
        ' Any failure is caught and gives Nothing, including a control with that id that is not a
        ' combo box. With no host, the function also ends with Nothing.
        Try
            If HostApp IsNot Nothing Then
                Return CType(HostApp.CommandBars.FindControl(Type:=Missing.Value, Id:=id), Microsoft.Office.Core.CommandBarComboBox)
            End If
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Excel's Undo list (its items are the captions of what can be undone), Nothing without it.
    ''' </summary>
    Public Function UndoButton() As Microsoft.Office.Core.CommandBarComboBox
        Return GetUndoOrRedoButton(gcUndoBtnID)
    End Function

    <DebuggerStepThrough()> _
    Public Function GetTextFromComboBox(ByVal combo As Microsoft.Office.Core.CommandBarComboBox, ByVal index As Integer) As String
        Try
            ' An exception is thrown (under V2011) when ListCount = 0 and valid index requested; if
            ' there is no list, then shouldn't something be hidden?
            If combo.ListCount = 0 Then
                Return ""
            End If
            ' An index equal to ListCount is allowed. A larger one is thrown here and handled by
            ' the catch below, which logs it and returns an empty string.
            If index > combo.ListCount Then
                Throw New ApplicationException("Requested index (" & index & ") exceeds ListCount (" & combo.ListCount & ")")
            End If
            Return combo(index)
        Catch ex As Exception
            Dim exCom = TryCast(ex, System.Runtime.InteropServices.COMException)
            ' COM errors with this one error code are not logged; every other exception is, and
            ' all of them return an empty string.
            If exCom Is Nothing OrElse Not (exCom.ErrorCode = -2147467259) Then
                Logger.LogError(ex, "t:\source\ralromex\Common\DMXLLibB_NET\iMenus.vb", 155, "GetTextFromComboBox")
            End If
            Return ""
        End Try
    End Function
End Class
