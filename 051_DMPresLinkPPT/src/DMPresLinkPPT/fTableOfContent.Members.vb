Namespace DMPresLinkPPT
Partial Public Class fTableOfContent

    ''' <summary>
    ''' The answer of a Yes/No message box, as MsgBox gives it.
    ''' </summary>
    Public Enum VBMsgBoxResult
        vbYes = MsgBoxResult.Yes
        vbNo = MsgBoxResult.No
    End Enum

    Private Shared Function MsgBoxYesNo(vPrompt As String) As VBMsgBoxResult
        Return MsgBox(vPrompt, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, dmPlainCaption())
    End Function

End Class
End Namespace

Namespace My.Resources
    ''' <summary>
    ''' The table of contents window's messages. Their texts stand in the program's string table,
    ''' which is not in this checkout (as DMLoadString), so each is empty.
    ''' </summary>
    Friend Module Resources
        Friend ReadOnly Property fTOC_AppendixKeywords_Error_Text1 As String = ""
        Friend ReadOnly Property fTOC_AppendixKeywords_Error_Text2 As String = ""
        Friend ReadOnly Property fTOC_AppendixKeywords_Error_Text3 As String = ""
        Friend ReadOnly Property fTOC_AppendixKeywords_Error_Text4 As String = ""
        Friend ReadOnly Property fTOC_AppendixKeywords_Error_Text5 As String = ""
    End Module
End Namespace
