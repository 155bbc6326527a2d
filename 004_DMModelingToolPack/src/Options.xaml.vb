Imports EvtaTra.UIControls.VBCompatibleControls


Partial Public Class Options

#Region "pColor Indicator increased by Double-Clicking on it"
    ''' <summary>
    ''' Each handler is bound by name from a MouseDoubleClick attribute in Options.xaml, so renaming
    ''' it here without changing the XAML breaks the build.
    ''' </summary>
    Private Sub QAlblInputColor_DblClick(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        ' Passes its own label so only that swatch's fill changes; swatches are matched by
        ' control, not by grid column.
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
End Class
