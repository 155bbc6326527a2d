Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.Configuration

Partial Public Class fManageVersions
    Inherits CompatibleWindow

    Private gFullName As String

    ''' <summary>
    ''' Visibility is only ever switched on here. When the flag is False, the checkbox keeps its
    ''' XAML default, which is unchecked.
    ''' </summary>
    Private Sub InitializeVersionAndVisibilityCheckBox(vVersionText As String, vIsVisibilityChecked As Boolean)
        QAtxtVersion.Text = vVersionText
        If vIsVisibilityChecked Then QAchkboxVisible.IsChecked = True
    End Sub

    Public Sub New(vVersionText As String, vIsVisibilityChecked As Boolean)
        InitializeComponent()
        InitializeVersionAndVisibilityCheckBox(vVersionText, vIsVisibilityChecked)
    End Sub

    Public Sub New(ByVal vHasVersion As Boolean, Optional ByVal vFullName As String = "", Optional ByRef vAllPages As Boolean = False, Optional ByVal vVersionText As String = "", Optional ByVal vIsVisibilityChecked As Boolean = False)
        InitializeComponent()
        ' Text and visibility are applied before Init runs, so anything Init sets on these
        ' controls takes precedence.
        InitializeVersionAndVisibilityCheckBox(vVersionText, vIsVisibilityChecked)
        Init(vHasVersion, vFullName, vAllPages)
    End Sub

End Class
