' Options dialog code that lets the user pick colours for a set of swatch labels and saves them as
' per-user settings. Double-clicking a swatch opens a Windows Forms colour dialog that starts at
' the swatch's current fill. A picked colour is kept only in that swatch's background until Apply
' writes every swatch to the "AutoColor" settings under HKEY_CURRENT_USER. OK applies and then
' closes; Cancel just closes.
Imports EvtaTra.UIControls.VBCompatibleControls


Partial Public Class Options

#Region "pColor Indicator increased by Double-Clicking on it"
    ''' <summary>
    ''' Each double-click handler passes its own swatch to SetFillColorForColorIndicator, which does
    ''' all of the work.
    ''' </summary>
    Private Sub QAlblInputColor_DblClick(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        Me.SetFillColorForColorIndicator(QAlblInputColor)
    End Sub

    Private Sub QAlblPartialInputColor_DblClick(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        Me.SetFillColorForColorIndicator(QAlblPartialInputColor)
    End Sub

    Private Sub QAlblFmlaColor_DblClick(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        Me.SetFillColorForColorIndicator(QAlblFmlaColor)
    End Sub

    Private Sub QAlblHyperLinkColor_DblClick(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        Me.SetFillColorForColorIndicator(QAlblHyperLinkColor)
    End Sub

    Private Sub QAlblWksLinkColor_DblClick(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        Me.SetFillColorForColorIndicator(QAlblWksLinkColor)
    End Sub

    Private Sub QAlblWkbLinkColor_DblClick(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        Me.SetFillColorForColorIndicator(QAlblWkbLinkColor)
    End Sub

    Private Sub QAlblDummyNumberColor_DblClick(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        Me.SetFillColorForColorIndicator(QAlblDummyNumberColor)
    End Sub
    Private Sub QAlblAuditFSetFmlaColor_DblClick(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        Me.SetFillColorForColorIndicator(QAlblAuditFSetFmlaColor)
    End Sub
#End Region

#Region "Colour swatches and buttons"
    ''' <summary>
    ''' Lets the user choose a swatch's colour (the colour dialog, starting at the current fill).
    ''' </summary>
    Private Sub SetFillColorForColorIndicator(vIndicator As CompatibleLabel)
        ' If the background is not a solid brush, the cast gives Nothing and the dialog opens at
        ' its default colour.
        Dim current = TryCast(vIndicator.Background, Windows.Media.SolidColorBrush)
        Using dialog As New Windows.Forms.ColorDialog()
            ' Only R, G and B are copied, so any alpha in the fill is dropped.
            If current IsNot Nothing Then dialog.Color = Drawing.Color.FromArgb(current.Color.R, current.Color.G, current.Color.B)
            ' Cancelling the dialog leaves the swatch as it was.
            If dialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub
            vIndicator.Background = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromRgb(dialog.Color.R, dialog.Color.G, dialog.Color.B))
        End Using
    End Sub

    Private Sub QAlblContextLinkColor_MouseDoubleClick(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        Me.SetFillColorForColorIndicator(QAlblContextLinkColor)
    End Sub

    ''' <summary>
    ''' Stores each swatch's colour (OLE) as AutoColor's setting of that colour, where AutoColor
    ''' reads it.
    ''' </summary>
    Private Sub QAbtnApply_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' Each key is the setting name its swatch is stored under, so renaming a key changes where
        ' the colour is saved.
        Dim swatches As New Dictionary(Of String, CompatibleLabel) From {
            {"InputColor", QAlblInputColor}, {"PartialInputColor", QAlblPartialInputColor}, {"FormulaColor", QAlblFmlaColor},
            {"HyperLinkColor", QAlblHyperLinkColor}, {"WksLinkColor", QAlblWksLinkColor}, {"WkbLinkColor", QAlblWkbLinkColor},
            {"DummyNumberColor", QAlblDummyNumberColor}, {"AuditableBelreVoFormulaColor", QAlblAuditFSetFmlaColor},
            {"ContextLinkColor", QAlblContextLinkColor}}
        For Each swatch In swatches
            Dim fill = TryCast(swatch.Value.Background, Windows.Media.SolidColorBrush)
            ' A swatch without a solid fill is skipped, and its stored value is left unchanged.
            If fill Is Nothing Then Continue For
            ' For a colour built from RGB values, ToOle gives R + G*256 + B*65536; for example,
            ' R=0, G=0, B=255 gives 16711680.
            Dim oleColor As Integer = Drawing.ColorTranslator.ToOle(Drawing.Color.FromArgb(fill.Color.R, fill.Color.G, fill.Color.B))
            oDMVBLib.iProduct().DMProductSetRegKeyValue(swatch.Key, oleColor, True, "AutoColor", DMVBLibB.iWinAPI.HKEY_CURRENT_USER)
        Next
    End Sub

    Private Sub QAbtnOK_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' Apply runs before Close, so the colours are written while the swatches still exist.
        QAbtnApply_Click(sender, e)
        Close()
    End Sub

    Private Sub QAbtnCancel_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' Closing without Apply discards any picked colours, because they were never written.
        Close()
    End Sub
#End Region
End Class
