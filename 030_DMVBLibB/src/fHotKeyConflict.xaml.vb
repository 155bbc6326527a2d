''' <summary>
''' Shows a dialog telling the user that a hotkey is already used by another macro, and records
''' which button closed it. The caller passes the conflicting macro to the constructor and sets
''' lDupKey, lDupIndex and lCurMacroName before showing the form. On activation those values are
''' built into the caption and option texts. Both buttons only hide the form and set IsCanceled,
''' which the caller reads afterwards.
''' </summary>
Public Class fHotKeyConflict
#Region "Public Fields"
    ''' <summary>
    ''' Set only by the two button handlers, and False by default until one of them runs.
    ''' </summary>
    Public IsCanceled As Boolean
    Public lDupIndex As Integer
    Public lDupKey As String
    Public lCurMacroName As String
    ''' <summary>
    ''' Its Name is read on each activation, so it must not be Nothing.
    ''' </summary>
    Private ReadOnly _lDuplicateMacro As HotkeyModel
#End Region
#Region "Public Methods"
    ' --------------------------------------------------------------------------------
    ' Procedure : QAbtnCancel_Click
    ' --------------------------------------------------------------------------------
    Public Sub QAbtnCancel_Click() Handles QAbtnCancel.Click
        Me.Hide()
        Me.IsCanceled = True
    End Sub

    ' --------------------------------------------------------------------------------
    ' Procedure : QAbtnOK_Click
    ' --------------------------------------------------------------------------------
    Public Sub QAbtnOK_Click() Handles QAbtnOK.Click
        Me.Hide()
        Me.IsCanceled = False
    End Sub

    ' --------------------------------------------------------------------------------
    ' Procedure : UserForm_Activate
    ' --------------------------------------------------------------------------------
    Public Sub UserForm_Activate() Handles Me.Activated
        ' For example, key "Ctrl+K", index 3 and macro "Save" give the frame text "Ctrl+K" is
        ' already in use by the macro "3, Save".
        Me.lblCaption.SetText(Me.lDupKey & " is already in use")
        Me.Frame2.SetText("""" & Me.lDupKey & """ is already in use by the macro """ & Me.lDupIndex & ", " & _lDuplicateMacro.Name & """")
        Me.QArbtnNew.SetText("• Remove the hotkey from the macro """ & Me.lDupIndex & ", " & _lDuplicateMacro.Name & """ and assign it to the macro being created/edited")
        Me.QArbtnSuggest.SetText("• Suggest another hotkey for the macro " & Me.lCurMacroName & " because " & Me.lDupKey & " is already assigned to macro """ & Me.lDupIndex & ", " & _lDuplicateMacro.Name & """")
        Me.QArbtnOff.SetText("• Turn off the hotkey for the macro """ & Me.lDupIndex & ", " & _lDuplicateMacro.Name & """")
    End Sub
#End Region
#Region "Constructors and Destructors"
    ' --------------------------------------------------------------------------------
    ' Procedure : Class_Initialize
    ' --------------------------------------------------------------------------------
    Public Sub New(lDuplicateMacro As HotkeyModel)
        _lDuplicateMacro = lDuplicateMacro

        ' Add any initialization after the InitializeComponent() call.
        Me.InitializeComponent()
    End Sub
#End Region
End Class
