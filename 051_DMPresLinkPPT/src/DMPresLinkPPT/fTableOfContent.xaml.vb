' Dialog that collects table-of-contents options into public fields, which the caller reads after
' the window closes. OK checks the appendix keyword text unless template section numbering is
' chosen, then fills the fields and closes. Cancel only sets the Cancel flag and closes, leaving
' the other fields untouched.
Namespace DMPresLinkPPT
Public Class fTableOfContent

    ''' <summary>
    ''' After OK, EnforceNumbersOnSectionTabs is always True, and each string field holds the label
    ''' of the checked radio button or keeps its previous value if none in its group is checked.
    ''' </summary>
    Public EnforceNumbersOnSectionTabs As Boolean
    Public PageNumbersInTOC As Boolean
    Public SectionNumbering As String
    Public AppendixKeyWords As String
    Public Layout_Renamed As String
    Public Cancel As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(vOwnerHandler As IntPtr)
        MyBase.New(vOwnerHandler)
        InitializeComponent()
    End Sub


    Private Sub QAbtnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles QAbtnCancel.Click
        Cancel = True
        Me.Close()
    End Sub

    Private Sub QAbtnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles QAbtnOk.Click

        If Not QArbtnSecNumTemplate.IsChecked Then
            ' The check is case-sensitive and depends on "%": "Appendix %" passes silently,
            ' "Appendix %%" is rejected, "Annex" (uppercase A, no %) asks for confirmation and
            ' "appendix" is rejected.
            If QAtxtAppendixKeywords.Text.Contains("%") AndAlso QAtxtAppendixKeywords.Text.IndexOf("%") <> QAtxtAppendixKeywords.Text.LastIndexOf("%") Then
                MsgBox(My.Resources.fTOC_AppendixKeywords_Error_Text1, MsgBoxStyle.Exclamation, My.Resources.fTOC_AppendixKeywords_Error_Text2)
                QAtxtAppendixKeywords.Focus()
                Return
            ElseIf Not QAtxtAppendixKeywords.Text.Contains("%") AndAlso QAtxtAppendixKeywords.Text.Contains("A") Then
                Dim vResult As VBMsgBoxResult = MsgBoxYesNo(My.Resources.fTOC_AppendixKeywords_Error_Text3)
                If vResult = vbNo Then
                    QAtxtAppendixKeywords.Focus()
                    Return
                End If
            ElseIf Not QAtxtAppendixKeywords.Text.Contains("%") AndAlso Not QAtxtAppendixKeywords.Text.Contains("A") Then
                MsgBox(My.Resources.fTOC_AppendixKeywords_Error_Text4 & " '" & QAtxtAppendixKeywords.Text & "'." & vbNewLine & My.Resources.fTOC_AppendixKeywords_Error_Text5,
                           MsgBoxStyle.Exclamation, My.Resources.fTOC_AppendixKeywords_Error_Text2)
                QAtxtAppendixKeywords.Focus()
                Return
            End If
        End If

        EnforceNumbersOnSectionTabs = True
        ' IsChecked is a nullable Boolean, so comparing it with True maps an indeterminate state
        ' to False.
        PageNumbersInTOC = If(QAchkboxPageNumbers.IsChecked = True, True, False)
        AppendixKeyWords = QAtxtAppendixKeywords.Text
        If QArbtnSecNumArabic.IsChecked = True Then SectionNumbering = "1, 2"
        If QArbtnSecNumRoman.IsChecked = True Then SectionNumbering = "I, II"
        If QArbtnSecNumTemplate.IsChecked = True Then SectionNumbering = "Template"
        If QArbtnOnePageFit.IsChecked = True Then Layout_Renamed = "One Page Fit"
        If QArbtnOnePageMulti.IsChecked = True Then Layout_Renamed = "One Page Multi"
        If QArbtnTwoPageFit.IsChecked = True Then Layout_Renamed = "Two Page Fit"
        Me.Close()
    End Sub

End Class
End Namespace
