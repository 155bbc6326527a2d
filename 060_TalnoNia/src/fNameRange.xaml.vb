Imports System.Runtime.Versioning
Imports DMDMSLib_NET
Imports DMLinkLib_NET
Imports EvtaTra
Imports EvtaTra.UIControls
Imports EvtaTra.Utils
Imports EvtaTra.ITPE
Imports EvtaTra.UIControls.VBCompatibleControls
Imports BelreVo.Utilities.Office
Imports BelreVo.Utilities.Office.Excel

Partial Public Class fNameRange
    Inherits RefCellPickerWindow

    Public Wkb As Microsoft.Office.Interop.Excel.Workbook

    Private gAllLMsVar, gLMVar, gCulledDetailList
    Private ReadOnly _caller As CompatibleWindow

    Public Sub New(ByVal caller As CompatibleWindow)
        ' The caller's window handle goes to the base picker, so caller must not be Nothing here.
        MyBase.New(caller.HWnd)
        Me.InitializeComponent()
        Me._caller = caller
    End Sub

    Public Overloads Overrides Function CreateExcelAppAbstraction() As ExcelApplication
        Return New ExcelApplication(mDOM.HostApp)
    End Function

    Protected Overrides Sub OnPickerFormShown(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'This is on show and it'll grab the XL selection
        MyBase.OnPickerFormShown(sender, e)

        ' Hide the calling window
        If Me._caller IsNot Nothing Then
            ' Hidden only after the base handler has taken the Excel selection, so the calling
            ' window stays out of the way while the range is picked.
            Me._caller.Hide()
        End If
    End Sub


    ''' <summary>
    ''' The name is the primary and the details joined by a space, as the user types them.
    ''' </summary>
    Private Sub cmbPrimary_TextChange(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        txtName.Text = Trim(cmbPrimary.Text & " " & cmbDetails.Text)
    End Sub

    Private Sub cmbDetails_TextChange(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        txtName.Text = Trim(cmbPrimary.Text & " " & cmbDetails.Text)
    End Sub
End Class
