Imports Microsoft.Office.Interop
Imports BelreVo.Utilities.Office.Excel
Imports EvtaTra.UIControls
Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.CoreInterop


Public Class fInsertCAGR

    Inherits RefCellPickerWindow
    ''' <summary>
    ''' ReadOnly, so only this class's constructor or initializer may assign it.
    ''' </summary>
    Private ReadOnly _enterHere As Excel.Range
    Private fStart As Excel.Range
    Private fEnd As Excel.Range
    Private Entered As Boolean

    ''' <summary>
    ''' The CAGR goes into the cell that is active when the window opens.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        _enterHere = HostApp.ActiveCell
    End Sub

    ''' <summary>
    ''' OK writes the CAGR of the start and end cells over the number of periods typed in.
    ''' </summary>
    Private Sub QAbtnOK_Click() Handles QAbtnOK.Click
        fStart = RefEditRange(QArefStart, vSingleCell:=True)
        fEnd = RefEditRange(QArefEnd, vSingleCell:=True)
        If fStart Is Nothing OrElse fEnd Is Nothing Then Exit Sub
        InsertCAGR(_enterHere, fStart, fEnd, CInt(Val(QAtxtNumPeriods.Text)))
        Entered = True
        DialogResult = True
    End Sub

    ''' <summary>
    ''' Each call wraps HostApp in a new object.
    ''' </summary>
    Public Overrides Function CreateExcelAppAbstraction() As ExcelApplication

        Return New ExcelApplication(HostApp)

    End Function

End Class
