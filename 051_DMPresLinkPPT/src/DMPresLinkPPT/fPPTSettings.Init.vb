Namespace DMPresLinkPPT
Partial Public Class fPPTSettings

  ''' <summary>
  ''' Loads the settings into the controls; with vShouldOpenColorSettings the import colours tab
  ''' is shown.
  ''' </summary>
  Public Sub Init(vShouldOpenColorSettings As Boolean)
    Cancelled = False
    QAcmbBackColor.Items.Clear()
    QAcmbBorderColor.Items.Clear()
    InitColorCombos()
    If vShouldOpenColorSettings Then
      QAtabImport.IsSelected = True
      QAntabImportColors.IsSelected = True
    End If
  End Sub
End Class
End Namespace
