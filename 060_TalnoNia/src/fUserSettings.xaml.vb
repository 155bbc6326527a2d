Imports System.ComponentModel
Imports EvtaTra.UIControls.VBCompatibleControls
Imports Microsoft.Win32

Partial Public Class fUserSettings
    Inherits DMVBLibB.ValidSettingCompatibleWindow

    Dim gEvents As Boolean

    Const dmPoints As String = "points"
    Const dmMillimeters As String = "millimeters"
    Const dmCentimeters As String = "centimeters"
    Const dmInches As String = "inches"


    Public Sub New(parentHWnd As IntPtr)
        ' Visual Basic requires the base constructor call to come first.
        MyBase.New(parentHWnd)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Caption = "User Settings"

        ' Handlers are attached only after InitializeComponent, which assigns the named control
        ' fields; attaching them earlier would dereference Nothing and throw.
        AddHandler QArbtnAlways.Click, AddressOf QArbtnAlways_Click
        AddHandler QArbtnNever.Click, AddressOf QArbtnNever_Click
        AddHandler QArbtnPrompt.Click, AddressOf QArbtnPrompt_Click
        ' Any selection made while the XAML loads happens before these handlers exist, so they
        ' never see it.
        AddHandler QAcmbLowestFont.SelectionChanged, AddressOf QAcmbLowestFont_Change
        AddHandler QAcmbHighestFont.SelectionChanged, AddressOf QAcmbHighestFont_Change
        AddHandler QAchkboxSyncWkbTemplate.Click, AddressOf QAchkboxSyncWkbTemplate_Click
        AddHandler QAchkboxSyncWksTemplate.Click, AddressOf QAchkboxSyncWksTemplate_Click
        AddHandler QAcmbSizingUnits.SelectionChanged, AddressOf QAcmbSizingUnits_Change
        AddHandler QAbtnHelp.Click, AddressOf QAbtnHelp_Click
        AddHandler QAbtnOK.Click, AddressOf QAbtnOK_Click
        AddHandler QAbtnCancel.Click, AddressOf QAbtnCancel_Click
        AddHandler QAbtnApply.Click, AddressOf QAbtnApply_Click
    End Sub

End Class
