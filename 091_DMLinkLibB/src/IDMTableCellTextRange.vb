Public Interface IDMTableCellTextRange
    ''' <summary>
    ''' Both move by one character when no count is given.
    ''' </summary>
    Function MoveEndChar(Optional vCount As Integer = 1) As Integer
    Function MoveStartChar(Optional vCount As Integer = 1) As Integer
    ReadOnly Property Text As String
    ReadOnly Property LastChar As String
    ReadOnly Property Firstchar As String
    ReadOnly Property CanLinkToSource As Boolean
    ReadOnly Property RowContext As String

    ''' <summary>
    ''' This helps keep the relationship between the original and expanded table, and also helps
    ''' build relation between PasteSpecial-ed values
    ''' </summary>
    ''' <returns></returns>
    Property ParentCell As iDMTableCell

    ''' <summary>
    ''' In some situation, we want the text range to exclude certain cosmetic/informational portion,
    ''' and this does the job; it returns a string containing what's been trimmed.
    ''' </summary>
    ''' <returns></returns>
    Function TrimRangeScripts() As TextRangeScriptInfo

    Sub TrimSpaces()
End Interface
