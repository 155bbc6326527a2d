' Shows a settings dialog that edits three auditing preferences through checkboxes. The
' constructor adds Save and Cancel buttons, then copies the current preference values into the
' checkboxes. Save writes the checkbox states back to the preferences and closes the window.
' Cancel closes without writing, so unsaved changes are dropped.
Imports System.Windows.Controls.Primitives
Imports BrataRex
Imports BrataRex.DynamicControlBar
Imports TalviDex.SmartAuditing
Imports EvtaTra.UIControls.VBCompatibleControls
Imports DMUtilities

Namespace VbaForms
Partial Public Class fSmartAuditingSettings
    Inherits BrataRex.CustomChromeWindow

    Protected Overrides ReadOnly Property ShowMinimizeMaximize As Boolean = False

    Public Sub New(ByVal ParentHandle As IntPtr)
        MyBase.New(ParentHandle)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Name = "QAwndUserPreferences"

        ' This must follow InitializeComponent, because LoadSettings reads checkboxes that the
        ' designer creates.
        AddControlModels()
        LoadSettings()
    End Sub

    Private Sub AddControlModels()
        Dim QAbtnSave = New ButtonDataModel("QAbtnSave", "Save", _
                                               New RelayCommand(AddressOf QAbtnSave_Click, Nothing), "", True, False)
        Me.RightControlModelsSource.Add(QAbtnSave)

        Dim QAbtnCancel = New ButtonDataModel("QAbtnCancel", "Cancel", _
                                          New RelayCommand(AddressOf QAbtnCancel_Click, Nothing), "", False, True)
        Me.RightControlModelsSource.Add(QAbtnCancel)
    End Sub

    Private Sub LoadSettings()
        QAchkboxHighlightSelectedPrecedentDependent.IsChecked = mSmartDepsPrecs.HighlightSelectedPrecedentDependent
        QAchkboxAlwaysUnhideHidden.IsChecked = HiddenTypeHelper.AlwaysUnhideHiddenSetting
        QAchkboxAlwaysRehideUnhidden.IsChecked = HiddenTypeHelper.AlwaysRehideUnhiddenSetting
    End Sub

    ''' <summary>
    ''' Settings are written before Close, so they are kept once the window is gone.
    ''' </summary>
    Private Sub QAbtnSave_Click(parameter As Object)
        SaveSettings()
        Close()
    End Sub

    Private Sub QAbtnCancel_Click(parameter As Object)
        Close()
    End Sub

    Private Sub SaveSettings()
        ' Reading .Value relies on IsChecked holding True or False, which LoadSettings set from
        ' the stored Boolean settings.
        mSmartDepsPrecs.HighlightSelectedPrecedentDependent = QAchkboxHighlightSelectedPrecedentDependent.IsChecked.Value
        HiddenTypeHelper.AlwaysUnhideHiddenSetting = QAchkboxAlwaysUnhideHidden.IsChecked.Value
        HiddenTypeHelper.AlwaysRehideUnhiddenSetting = QAchkboxAlwaysRehideUnhidden.IsChecked.Value
    End Sub

End Class
End Namespace
