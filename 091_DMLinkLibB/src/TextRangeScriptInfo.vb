''' <summary>
''' This represents certain information pattern on a TextRange, such as superscript and footnote
''' </summary>
Public Structure TextRangeScriptInfo
    Public Superscript As String
    Public Footnote As String

    ''' <summary>
    ''' As a Structure it is copied on assignment, and a default instance has both fields Nothing.
    ''' </summary>
    Public Sub New(vSuperScript As String, vFootnote As String)
        Superscript = vSuperScript
        Footnote = vFootnote
    End Sub
End Structure
