Imports DMVBLibB_NET.GlobalFunctions

Partial Public Class fNameChart

#Region "Initialization"
    Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleWindow

    ''' <summary>
    ''' Read by the caller after the dialog closes. OK sets it False and Cancel sets it True.
    ''' </summary>
    Public Cancelled As Boolean

    Dim gAllLMsVar As Object
    Dim gLMVar As Object
    Dim gCulledDetailList As Object

    ''' <summary>
    ''' The embedded chart (its chart object) whose title is edited; the caller sets it.
    ''' </summary>
    Public CurrentChartSheet As Object

    Public Sub New(parentHWnd As IntPtr)
        MyBase.New(parentHWnd)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Caption = "Edit Chart Name"
    End Sub
#End Region

    ''' <summary>
    ''' Both lists share UpdateControls and pass in whichever list changed.
    ''' </summary>
    Private Sub QAcmbPrimary_Change() Handles QAcmbPrimary.SelectionChanged
        Call UpdateControls(Me.QAcmbPrimary)

    End Sub
    Private Sub QAcmbDetails_Change() Handles QAcmbDetails.SelectionChanged
        Call UpdateControls(Me.QAcmbDetails)

    End Sub

#Region "ButtonClicks"

    Private Sub QAbtnOK_Click() Handles QAbtnOK.Click

        InternationalFuncs.mvCommonDialogs.lastCommonDialog = Nothing
        Me.Cancelled = False

        'Set the text requested

        Me.CurrentChartSheet.chart.HasTitle = True
        ' Runs only after HasTitle is turned on, since a chart without a title has no
        ' ChartTitle to write to.
        Me.CurrentChartSheet.chart.ChartTitle.fullText = EvtaTra.UIControls.GetCompatibleText(Me.QAtxtName)

        Me.Close()


    End Sub

    Private Sub QAbtnCancel_Click() Handles QAbtnCancel.Click

        Me.Cancelled = True

        InternationalFuncs.mvCommonDialogs.lastCommonDialog = Nothing
        Me.Close()

    End Sub

#End Region

#Region "Utilities"

    ''' <summary>
    ''' The name is the primary and the details joined by a space; OK needs a name.
    ''' </summary>
    Private Sub UpdateControls(ByVal vChanged As Object)
        Me.QAtxtName.Text = Trim(Me.QAcmbPrimary.Text & " " & Me.QAcmbDetails.Text)
        Me.QAbtnOK.IsEnabled = (Me.QAtxtName.Text <> "")
    End Sub

#End Region

End Class
