Namespace DMPresLinkPPT
Partial Public Class fPPTSettings

  ''' <summary>
  ''' OK keeps what the window loaded (the picture colour behaviours) and the view model's
  ''' settings; the caller reads Cancelled.
  ''' </summary>
  Private Sub QAbtnOK_Click() Handles QAbtnOK.Click
    mPL.SetPictureBackColorBehavior(QAcmbBackColor.Text)
    mPL.SetPictureBorderColorBehavior(QAcmbBorderColor.Text)
    _viewModel.StoreSettings()
    Cancelled = False
    Me.Close()
  End Sub

  Private Sub QAbtnCancel_Click() Handles QAbtnCancel.Click
    Cancelled = True
    Me.Close()
  End Sub
End Class
End Namespace
