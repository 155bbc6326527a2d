' Groups link pieces by their sheet-and-cell address, builds one CellComments per address, and
' writes each into the matching cell's comment in the active workbook. New text is appended after
' any comment text already on the cell, in chunks the text frame accepts. The creator headings are
' then bolded and the box is resized to a bounded width. Each step logs its errors instead of
' raising them.
Imports DMInterfaces
Imports EvtaTra.Utilities
Imports EvtaTra.Utilities.ExtensionMethods
Imports Microsoft.Office.Interop.Excel

Namespace Comments
    Public Class CommentHelper
        'Constants

        Private Const CommentBoxMaxWidth As Single = 200.0!

        'Members 
        Private ReadOnly _fullAddressCommentsMapping As Dictionary(Of String, List(Of ILinkedItemPiece))
        Private ReadOnly _fullAddressFinalCommentMapping As Dictionary(Of String, CellComments)
        ''' <summary>
        ''' Both maps are filled during construction, grouping first and formatting second, so
        ''' ExportToExcel only has to write.
        ''' </summary>
        Public Sub New(comments As List(Of ILinkedItemPiece))
            _fullAddressCommentsMapping = New Dictionary(Of String, List(Of ILinkedItemPiece))()
            _fullAddressFinalCommentMapping = New Dictionary(Of String, CellComments)()
            GenerateAddressCommentsMapping(comments)
            GenerateCommentToExport()
        End Sub

        Private Sub GenerateAddressCommentsMapping(comments As List(Of ILinkedItemPiece))
            Try
                For Each per In comments
                    ' Pieces sharing a FullAddress land in one list in input order, so their texts
                    ' are joined into a single comment.
                    If Not _fullAddressCommentsMapping.ContainsKey(per.FullAddress) Then
                        _fullAddressCommentsMapping.Add(per.FullAddress, New List(Of ILinkedItemPiece))
                    End If

                    _fullAddressCommentsMapping(per.FullAddress).Add(per)
                Next
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Sub

        Private Sub GenerateCommentToExport()
            Try
                For Each address As String In _fullAddressCommentsMapping.Keys
                    ' Each address gets one CellComments, which formats its pieces immediately.
                    _fullAddressFinalCommentMapping.Add(address, New CellComments(address, _fullAddressCommentsMapping(address)))
                Next
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Sub

        Private Shared Sub ResizeCommentBox(cell As Range)
            Try
                If cell.Comment Is Nothing Then Exit Sub

                ' Below order is important
                cell.Comment.Shape.TextFrame.AutoSize = False
                cell.Comment.Shape.TextFrame.AutoSize = True

                Dim width = cell.Comment.Shape.Width
                Dim height = cell.Comment.Shape.Height
                ' Boxes no wider than the limit keep their autosized dimensions.
                If width <= CommentBoxMaxWidth Then Exit Sub

                ' The height grows so the narrower box keeps a similar area, divided by 1.5: width
                ' 300 and height 30 give 300 * 30 / 200 / 1.5 = 30.
                Dim ratio = width * height / CommentBoxMaxWidth / 1.5
                cell.Comment.Shape.Width = CommentBoxMaxWidth
                cell.Comment.Shape.Height = ratio
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Sub

        Private Shared Sub AppendContentToTextFrame(content As String, textFrame As TextFrame)
            Try
                ' Max 255 characters can be set in a call
                Dim currentIndex = 0
                ' Chunks are at most Byte.MaxValue (255) characters, so 600 characters go in as
                ' 255, 255 and 90; each chunk is inserted after the frame's last character, which
                ' appends it.
                Do While currentIndex < content.Length
                    Dim stringLength As Integer = Math.Min(content.Length - currentIndex, Byte.MaxValue)
                    textFrame.Characters(textFrame.Characters().Count + 1).Insert(content.Substring(currentIndex, stringLength))
                    currentIndex += stringLength
                Loop
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Sub

        Public Sub ExportToExcel()
            Try
                ' The warning check runs once, before any cell is written.
                SDMUtilities.Utilities.LinkedItemHelper.ShowContextToCommentWarningIfNecessary(New SDMUtilities.Utilities.XLinkSettings(mDOM.oDMLinkLib.iPublic))
                For Each address As String In _fullAddressFinalCommentMapping.Keys
                    _fullAddressFinalCommentMapping(address).ExportToCell()
                Next
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Sub

        Public Shared Sub ExportCommentToCell(cell As Range, comment As String, boldIntervals As List(Of Interval))
            Try
                If cell.Comment Is Nothing Then
                    ' A new comment is emptied and set not bold, so that only the heading
                    ' intervals end up bold.
                    cell.AddComment
                    cell.Comment.Shape.TextFrame.Characters.Insert("")
                    cell.Comment.Shape.TextFrame.Characters.Font.Bold = False
                End If

                Dim textFrame = cell.Comment.Shape.TextFrame
                ' Text already on the cell is kept, and a line feed separates it from the new
                ' text.
                If textFrame.Characters().Count > 0 Then
                    AppendContentToTextFrame(StringExtensions.LineFeedString, textFrame)
                End If

                ' This is measured after the separator, so interval starts, which count from the
                ' beginning of the new text, are shifted onto the frame's positions.
                Dim startOffset = textFrame.Characters().Count
                AppendContentToTextFrame(comment, textFrame)

                For Each oneInterval In boldIntervals
                    oneInterval.ApplyBold(textFrame, startOffset)
                Next

                ResizeCommentBox(cell)

                ' Lets Excel process pending messages before the next cell is written.
                System.Windows.Forms.Application.DoEvents()
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Sub

        Public Shared Sub ExportCommentToCell(cellAddress As String, comment As String, boldIntervals As List(Of Interval))
            Try
                ' The address is resolved against the active workbook, so the target cell depends
                ' on which workbook is active at export time.
                ExportCommentToCell(GaldaTro.iRange.RefRange(mDOM.HostApp.ActiveWorkbook, cellAddress), comment, boldIntervals)
                Cursor.Current = Cursors.Default
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Sub
    End Class

End Namespace
