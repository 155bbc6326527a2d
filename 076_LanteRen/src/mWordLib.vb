' Supplies Word helpers: command-bar names as string constants, a late-bound chart test, a check
' for an empty range just below a table, and the name of a document's container and of its
' application. The container functions go through SafeWordCalls.TryGetContainer and turn any
' failure into an empty string.
Option Explicit On

Imports DMVBLibB.AtlasDocEnum
Imports DMVBLibB.AtlasServer
Imports DMVBLibB
Imports EvtaTra.Utilities
Imports Word = Microsoft.Office.Interop.Word

Friend Module mWordLib

    '----Bar Names----
    Public Const dmBarText As String = "Text"
    Public Const dmBarInline As String = "Inline Picture"
    Public Const dmBarOLE As String = "OLE Object"
    Public Const dmBarShapes As String = "Shapes"
    Public Const dmBarFloating As String = "Floating Picture"
    Public Const dmBarTables As String = "Tables"
    Public Const dmBarTableCells As String = "Table Cells"
    Public Const dmBarTableText As String = "Table Text"
    Public Const dmBarTablePics As String = "Table Pictures"
    Public Const dmBarTableWhole As String = "Whole Table"
    Public Const dmBarSpelling As String = "Spelling"
    Public Const dmBarGrammar1 As String = "Grammar"
    Public Const dmBarGrammar2 As String = "Grammar (2)"
    Public Const dmBarFootnotes As String = "Footnotes"
    Public Const dmBarLists As String = "Lists"
    Public Const dmEndnotes As String = "Endnotes"
    Public Const dmHeadings As String = "Headings"
    Public Const dmTableHeadings As String = "Table Headings"
    Public Const dmTableLists As String = "Table Lists"
    Public Const dmFontPopup As String = "Font Popup"
    Public Const dmFontParagraph As String = "Font Paragraph"
    Public Const dmHyperlinkContextMenu As String = "Hyperlink Context Menu"

    Public Const dmComment As String = "Comment"

    Private Const gcMenuMainName As String = "Menu Bar"
    Private Const gcFileMenuID As Integer = 30002
    Private Const gcEditMenuID As Integer = 30003
    Private Const gcHelpMenuID As Integer = 30010
    Private Const gcMenuUndoID As Integer = 128
    Private Const gcMenuRedoID As Integer = 129
    Private Const gcFileNewBtnID As Integer = 18
    Private Const gcBarFormatting As Integer = 2
    Private Const gcBarIncrFontID As Integer = 403
    Private Const gcBarDecrFontID As Integer = 404

    Private gPopup As Microsoft.Office.Core.CommandBarPopup

    ''' <summary>
    ''' Late-bound, since Option Strict is off here. An object with no HasChart member, or one that
    ''' throws, counts as having no chart.
    ''' </summary>
    Private Function HasChart(ByVal vObject As Object) As Boolean
        Try
            Return CBool(vObject.HasChart)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For example, a collapsed range (Text "") whose Tables.Count is 1 but whose wdWithInTable is
    ''' False gives True, while the same range inside a cell gives False. A null range or any error
    ''' leaves the default False.
    ''' </summary>
    Public Function JustTouchingBottomOfTable(ByVal vRange As Word.Range) As Boolean
        On Error GoTo ErrHandler
        If vRange Is Nothing Then Exit Function
        If vRange.Tables.Count = 1 Then
            If Len(vRange.Text) = 0 Then
                If Not vRange.Information(Word.WdInformation.wdWithInTable) Then
                    JustTouchingBottomOfTable = True
                End If
            End If
        End If
ErrHandler:
    End Function

    Public Function ContainerName(Optional ByVal doc As Word.Document = Nothing) As String
        Try
            ' TryGetContainer already returns Nothing when there is no active document or the read
            ' fails. So Nothing here gives "" without logging, and the Catch only logs a failed
            ' read of Name.
            Dim container As Object = SafeWordCalls.TryGetContainer(doc)
            If container Is Nothing Then Return ""
            Return CStr(container.Name)
        Catch ex As Exception
            Logger.LogError(ex)
            Return ""
        End Try
    End Function

    Public Function ContainerApplicationName(Optional ByVal doc As Word.Document = Nothing) As String
        Try
            Dim container As Object = SafeWordCalls.TryGetContainer(doc)
            If container Is Nothing Then Return ""
            ' Reads the hosting application's name late-bound. As in ContainerName, no container
            ' gives "" silently, and a failed read is logged and gives "".
            Return CStr(container.Application.Name)
        Catch ex As Exception
            Logger.LogError(ex)
            Return ""
        End Try
    End Function

End Module
