' Builds a window owned by the handle from mDOM.ExcelHandle, records the isRowForm flag, creates
' its controls and then connects their click and text-change events to handler methods.
Imports EvtaTra.UIControls.VBCompatibleControls

Namespace VbaForms
Partial Public Class fInsert
    Inherits CompatibleWindow

    Public bRows As Boolean
    Public bInitialized As Boolean

    Public Sub New(ByVal isRowForm As Boolean)
        MyBase.New(mDOM.ExcelHandle)
        ' Stored before InitializeComponent and InitializeFields run, so any code they execute
        ' already sees the flag.
        bRows = isRowForm
        InitializeComponent()
        InitializeFields()
        ' Handlers are attached only after InitializeComponent, because the named controls exist
        ' only once it has built them.
        AddHandler QArbtnInsert.Click, AddressOf QArbtnInsert_Click
        AddHandler QArbtnDelete.Click, AddressOf QArbtnDelete_Click
        AddHandler QArbtnFormat.Click, AddressOf QArbtnFormat_Click
        AddHandler QAtxtSpan.TextChanged, AddressOf QAtxtSpan_Change
        AddHandler QArbtnInherit.Click, AddressOf QArbtnInherit_Click
        AddHandler QArbtnCustom.Click, AddressOf QArbtnCustom_Click
        AddHandler QArbtnNone.Click, AddressOf QArbtnNone_Click
        AddHandler QArbtnRetain.Click, AddressOf QArbtnRetain_Click
        AddHandler QArbtnSetSize.Click, AddressOf QArbtnSetSize_Click
        AddHandler QAbtnOK.Click, AddressOf QAbtnOK_Click
        AddHandler QAbtnCancel.Click, AddressOf QAbtnCancel_Click
    End Sub

End Class
End Namespace
