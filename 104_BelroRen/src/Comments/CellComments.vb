' Builds the text of one cell's comment from several creator-aware pieces: each piece becomes a
' "creator:" heading line followed by its value, and pieces are separated by line breaks. All
' formatting happens during construction; ExportToCell then hands the final string and the heading
' spans to CommentHelper, which writes the text and bolds those spans.
Imports DMInterfaces
Imports EvtaTra.Utilities
Imports EvtaTra.Utilities.ExtensionMethods

Namespace Comments
    Public Class CellComments
        Private ReadOnly _comments As List(Of ICreatorAwareContent)
        Private ReadOnly _cellAddress As String
        Private _finalCommentString As String
        Private ReadOnly _boldIntervals As List(Of Interval)

        Private Sub New()
            _comments = New List(Of ICreatorAwareContent)
            _boldIntervals = New List(Of Interval)
        End Sub

        ''' <summary>
        ''' Copies the given list so later changes to the caller's list do not alter this comment,
        ''' then formats at once.
        ''' </summary>
        Public Sub New(cellAddress As String, comments As List(Of ICreatorAwareContent))
            Me.New()

            _cellAddress = cellAddress
            For Each per In comments
                _comments.Add(per)
            Next
            ProcessComments()
        End Sub

        Public Sub New(cellAddress As String, comments As List(Of ILinkedItemPiece))
            ' Every piece must also be an ICreatorAwareContent, or the cast fails when ToList
            ' runs.
            Me.New(cellAddress, comments.Cast(Of ICreatorAwareContent).ToList())
        End Sub

        Public Sub New(comment As CellComment)
            Me.New(comment.CellAddress, New List(Of ICreatorAwareContent) From {comment})
        End Sub

        Private Sub ProcessComments()
            Try
                Dim content As New Text.StringBuilder
                Dim offset As Integer

                For i As Integer = 0 To _comments.Count - 1
                    If content.Length > 0 Then
                        content.AppendSingleCharacterNewLine
                    End If
                    ' The offset is taken after the separator, so each heading's bold interval
                    ' starts at its real position in the string; for a first piece by "ann" the
                    ' interval is (0, 4), covering "ann:".
                    offset = content.Length

                    Dim currentComment = _comments(i)
                    Dim creator = currentComment.Creator
                    Dim uniqueCreatorText = $"{creator}:"

                    _boldIntervals.Add(New Interval(offset, uniqueCreatorText.Length))

                    content.Append(uniqueCreatorText)
                    content.AppendSingleCharacterNewLine
                    content.Append(currentComment.PieceValue)
                Next

                ' This stays Nothing if an exception was logged above, and an empty list gives "";
                ' in both cases ExportToCell writes nothing.
                _finalCommentString = content.ToString
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Sub

        Public Sub ExportToCell()
            Try
                If String.IsNullOrEmpty(_finalCommentString) Then Exit Sub
                CommentHelper.ExportCommentToCell(_cellAddress, _finalCommentString, _boldIntervals)
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Sub
    End Class
End Namespace
