Imports System.Windows
Imports System.Windows.Controls
Imports EvtaTra.Utilities.ExtensionMethods

''' <summary>
''' The exhibit settings (fUserSettings' Exhibit Settings button): the caption, headline, header,
''' subheader and footnote, each its text, its Word style and the exhibits it goes with (chart
''' picture, table picture, Word table: dmExhibitOperation's flags added up), and the header's line
''' with its colour; read and written as the user's other settings are (mPL.ReadSetting and
''' WriteSetting), the style names' defaults mConst's.
''' </summary>
Partial Public Class fExhibitSettings

    ''' <summary>
    ''' The controls that show the settings, by setting: a text or combo box its text, three boxes
    ''' the flags, a label the colour.
    ''' </summary>
    Private Function Settings() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {mConst.dmRegExhibitCaptionLabel, QAtxtCapText}, {mConst.dmRegExhibitCaptionStyleName, QAcmbCapStyle},
            {mConst.dmRegExhibitCaptionInclude, {QAchkboxCapChartPicture, QAchkboxCapTablePicture, QAchkboxCapWordTable}},
            {mConst.dmRegExhibitHeadlineCaption, QAtxtHeadlineText}, {mConst.dmRegExhibitHeadlineStyleName, QAcmbHeadlineStyle},
            {mConst.dmRegExhibitHeadlineInclude, {QAchkboxHeadlineChartPicture, QAchkboxHeadlineTablePicture, QAchkboxHeadlineWordTable}},
            {mConst.dmRegExhibitHeaderText, QAtxtHeaderText}, {mConst.dmRegExhibitHeaderStyleName, QAcmbHeaderStyle},
            {mConst.dmRegExhibitHeaderInclude, {QAchkboxHeaderChartPicture, QAchkboxHeaderTablePicture, QAchkboxHeaderWordTable}},
            {mConst.dmRegExhibitHeaderInclLine, {QAchkboxLineChartPicture, QAchkboxLineTablePicture, QAchkboxLineWordTable}},
            {mConst.dmRegHeaderFillColor, QAlblColorPicker},
            {mConst.dmRegExhibitSubHeaderText, QAtxtSubHeadText}, {mConst.dmRegExhibitSubHeaderStyleName, QAcmbSubHeadStyle},
            {mConst.dmRegExhibitSubHeaderInclude, {QAchkboxSubHeadChartPicture, QAchkboxSubHeadTablePicture, QAchkboxSubHeadWordTable}},
            {mConst.dmRegExhibitFootnoteText, QAtxtFootText}, {mConst.dmRegExhibitSourceStyleName, QAcmbFootStyle},
            {mConst.dmRegExhibitFootInclude, {QAchkboxFootChartPicture, QAchkboxFootTablePicture, QAchkboxFootWordTable}}}
    End Function

    Private Shared ReadOnly StyleDefaults As New Dictionary(Of String, Object) From {
        {mConst.dmRegExhibitCaptionStyleName, mConst.dmDefExhibitCaptionStyleName}, {mConst.dmRegExhibitHeadlineStyleName, mConst.dmDefExhibitHeadlineStyleName},
        {mConst.dmRegExhibitHeaderStyleName, mConst.dmDefExhibitHeaderStyleName}, {mConst.dmRegExhibitSubHeaderStyleName, mConst.dmDefExhibitSubHeaderStyleName},
        {mConst.dmRegExhibitSourceStyleName, mConst.dmDefExhibitSourceStyleName}}

    Private Shared ReadOnly Flags As Integer() = {mConst.dmExhibitOperation.dmChartPicture, mConst.dmExhibitOperation.dmTablePicture, mConst.dmExhibitOperation.dmWordTable}

    ''' <summary>
    ''' Shows the user's settings, or with vDefaults the defaults.
    ''' </summary>
    Private Sub Init(Optional ByVal vDefaults As Boolean = False)
        For Each lSetting In Settings()
            Dim lDefault As Object = Nothing
            StyleDefaults.TryGetValue(lSetting.Key, lDefault)
            Dim lValue As Object = If(vDefaults, lDefault, mPL.ReadSetting(lSetting.Key, lDefault))
            If TypeOf lSetting.Value Is CheckBox() Then
                For i As Integer = 0 To 2
                    lSetting.Value(i).IsChecked = (CInt(Val(If(lValue, 0))) And Flags(i)) <> 0
                Next
            ElseIf TypeOf lSetting.Value Is Label Then
                lSetting.Value.Background = If(lValue Is Nothing, Nothing, CInt(lValue).ToSolidColorBrush())
            Else
                lSetting.Value.Text = CStr(If(lValue, ""))
            End If
        Next
    End Sub

    Private Function SettingValue(ByVal vControl As Object) As Object
        If TypeOf vControl Is CheckBox() Then Return Enumerable.Range(0, 3).Where(Function(i) vControl(i).IsChecked = True).Sum(Function(i) Flags(i))
        If TypeOf vControl Is Label Then Return If(vControl.Background Is Nothing, "", CObj(CType(vControl.Background, Media.Brush).ToVbColor()))
        Return CStr(vControl.Text)
    End Function

    Private Sub QAbtnOK_Click(sender As Object, e As RoutedEventArgs)
        For Each lSetting In Settings()
            mPL.WriteSetting(lSetting.Key, SettingValue(lSetting.Value))
        Next
        Close()
    End Sub

    Private Sub QAbtnCancel_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub QAbtnDefaults_Click(sender As Object, e As RoutedEventArgs)
        Init(True)
    End Sub

    ''' <summary>
    ''' A double click lets the user choose the line's colour (030's colour dialog).
    ''' </summary>
    Private Sub QAlblColorPicker_DoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        Dim lColor As Integer = If(QAlblColorPicker.Background Is Nothing, 0, QAlblColorPicker.Background.ToVbColor())
        If DMVBLibB.iWinAPI.GetColorFromUser(lColor) Then QAlblColorPicker.Background = lColor.ToSolidColorBrush()
    End Sub
End Class
