Imports System.Windows.Controls
Imports EvtaTra.UIControls.VBCompatibleControls

Namespace DMPresLinkPPT
''' <summary>
''' Interaction logic for fPPTNumbers.xaml
''' </summary>
Public Class fPPTNumbers
    Inherits CompatibleWindow

    Public Sub New(ByVal parentHWnd As IntPtr)
        MyBase.New(parentHWnd)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#Region "Public and Friend variables"
    Public HndlEvents As Boolean
#End Region

#Region "Private variables"
    Private Const gcPageNumShape As String = "_Page_Number"

    Private gPres As Microsoft.Office.Interop.PowerPoint.Presentation
    Private gDisplayList() As String
    Private gNumberContentSlidesOnly As Boolean
    ''' <summary>
    ''' A VB Collection, so items are indexed from 1, not 0.
    ''' </summary>
    Private gSectionTabGuesses As New Collection

#End Region

#Region "Controls"

#Region "Private Sub QAbtnCancel_Click()"
    'used to be CancelButton_Click
    Private Sub QAbtnCancel_Click() Handles QAbtnCancel.Click
        ' Unlike the new-template dialog, these buttons set neither IsCancel nor IsDefault, so Esc
        ' and Enter do not trigger them.
        Hide()
    End Sub
#End Region

#Region "Private Sub QAbtnOK_Click()"
    'Used to be OKButton_Click
    Private Sub QAbtnOK_Click() Handles QAbtnOK.Click
        Hide()
    End Sub
#End Region

#Region "Private Sub QAlstMain_Click()"
    'Used to be lstDates_Click
    Private Sub QAlstMain_Change() Handles QAlstMain.SelectionChanged

    End Sub

#End Region

#End Region

End Class
End Namespace
