' Resizes the comment boxes on every worksheet among the selected sheets so each box fits its
' text. The main routine gathers all comments first, records them for undo, then sizes each one:
' width from the character count of its longest line, height from an estimated line count. When
' the active sheet is not a worksheet, the first selected worksheet is activated during the pass
' and the original sheet is activated again at the end. Errors are logged per comment, so one
' failing comment does not stop the rest.
Imports Microsoft.VisualBasic.FileIO
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop.Excel

Public Class CommentTool

#Region "Auto-Resize All Comments"

    Public Shared Sub AutoResizeCommentsOnSelectedSheets()
        Try
            Dim vCommentList As New List(Of Object)
            Dim vActiveSheet
            Dim vMadeActiveSheetSpot As Boolean
            For Each Obj In HostApp.ActiveWindow.SelectedSheets
                ' vActiveSheet is filled only when the active sheet is some other sheet type, such
                ' as a chart, and that is the sheet reactivated afterwards.
                If Not TypeName(HostApp.ActiveWindow.ActiveSheet) = GetType(Worksheet).Name Then vActiveSheet = HostApp.ActiveWindow.ActiveSheet
                If TypeName(Obj) = GetType(Worksheet).Name Then
                    If Not vActiveSheet Is Nothing Then
                        ' Only the first worksheet found is activated, and only when the original
                        ' active sheet was not a worksheet.
                        If vMadeActiveSheetSpot = False Then
                            Obj.Activate
                            vMadeActiveSheetSpot = True
                        End If
                    End If
                    For Each vComment As Comment In Obj.Comments
                        vCommentList.Add(vComment)
                    Next
                End If
            Next

            If vCommentList.Count = 0 Then
                If vActiveSheet IsNot Nothing Then vActiveSheet.Activate
                Exit Sub
            End If

            ' The undo snapshot is taken before any shape changes, and only when at least one
            ' comment was found.
            oDMXLLib.iUndoRedo.CaptureCommentUndo(vCommentList, "Auto-Resize All Comments")

            Dim vLongestLineCharacterCount As Integer
            For Each vComment As Comment In vCommentList
                Try
                    vLongestLineCharacterCount = GetLineCharacterCount(FindLongestLine(vComment.Text))
                    ' FindLongestLine returns Nothing when every line is empty, which counts as 0;
                    ' the whole text length is then used, and a comment still at 0 is left
                    ' untouched.
                    If vLongestLineCharacterCount = 0 Then
                        vLongestLineCharacterCount = GetLineCharacterCount(vComment.Text)
                    End If
                    If vLongestLineCharacterCount = 0 Then Continue For
                    SetPreferredWidth(vComment, vLongestLineCharacterCount)
                    SetPreferredHeight(vComment)
                Catch ex As Exception
                    Logger.LogError(ex)
                End Try
            Next

            oDMXLLib.iUndoRedo.SetGenericUndo()

            If vActiveSheet IsNot Nothing Then vActiveSheet.Activate

        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Shared Sub SetPreferredWidth(
                            ByVal vComment As Comment,
                            ByVal vLongestLineCharacterCount As Integer
                            )
        ' Width rises by 48 per ten characters and is clamped to 48..192. Example: 25 characters
        ' gives 25/10 + 0.5 = 3.0, so 3 * 48 = 144; 30 characters gives 3.5, which Math.Round
        ' takes to 4 by its round-to-even default, so 192.
        Dim vPreferredWidth As Integer = Math.Round(vLongestLineCharacterCount / 10 + 0.5) * 48
        If vPreferredWidth > 192 Then
            vPreferredWidth = 192
        ElseIf vPreferredWidth < 48 Then
            vPreferredWidth = 48
        End If
        vComment.Shape.Width = vPreferredWidth
    End Sub

    Private Shared Sub SetPreferredHeight(ByVal vComment As Comment)
        ' Each estimated line gets 14 points, with a floor of 56, so any text up to four lines
        ' gets the same height.
        Dim vPreferredHeight As Integer = GetNumberOfLines(vComment.Text) * 14
        If vPreferredHeight < 56 Then vPreferredHeight = 56
        vComment.Shape.Height = vPreferredHeight
    End Sub

    Private Shared Function GetNumberOfLines(ByVal vText As String) As Integer
        Dim vLines As String() = vText.Split(ControlChars.Lf)
        Dim vNumberOfLongLines As Integer
        For Each vLine As String In vLines
            ' Each line counts once, plus one extra line for every full 50 characters it holds;
            ' e.g. a 120-character line counts as 1 + 2 = 3.
            vNumberOfLongLines += vLine.Length \ 50
        Next

        Return vNumberOfLongLines + vLines.Length
    End Function

    Private Shared Function GetLineCharacterCount(ByVal vLineText As String) As Integer
        Return Len(vLineText)
    End Function

    Private Shared Function FindLongestLine(ByVal vText As String) As String
        Dim vLineSplit() As String = Split(vText, ControlChars.Lf)

        Dim vLongestLineText As String
        Dim vLongestLineCharacterCount As Integer = 0
        For Each vLineText As String In vLineSplit
            Dim vLineCharacterCount As Integer = GetLineCharacterCount(vLineText)
            ' The strict comparison keeps the first of equally long lines and never picks an empty
            ' line.
            If vLineCharacterCount > vLongestLineCharacterCount Then
                vLongestLineCharacterCount = vLineCharacterCount
                vLongestLineText = vLineText
            End If
        Next

        Return vLongestLineText
    End Function

#End Region

End Class
