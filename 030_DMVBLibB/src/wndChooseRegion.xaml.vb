' A dialog that lists the regions from the AvailableRegions setting, a JSON string array, and lets
' the user pick one. OK copies the combo box text into Region_Renamed, and Cancel sets Cancelled.
Imports EvtaTra.UIControls
Imports Newtonsoft.Json

Partial Public Class fChooseRegion
    Inherits VBCompatibleControls.CompatibleWindow

    Private Const dmDefault As String = "(Regional selection not available)"
    Public Region_Renamed As String
    Public Cancelled As Boolean

    Public Function OnlineSettings() As DefaultSettingsConnector
        Return DefaultSettingsConnector.Instance
    End Function

    Sub New(vRegion As String)
        InitializeComponent()

        Init(vRegion)
    End Sub

    Private Sub Init(vRegion As String)
        Dim allRegions = JsonConvert.DeserializeObject(Of List(Of String))(OnlineSettings().GetValue("RalroMex/Hotkeys/Excel", "AvailableRegions"))

        ' With no regions the placeholder text is shown, and OK then returns that text as the
        ' region.
        If allRegions.Count = 0 Then
            QAcmbRegions.Text = dmDefault
        Else
            For Each region In allRegions
                QAcmbRegions.Items.Add(region)
            Next

            ' The caller's region is preselected only if it is listed; otherwise the text becomes
            ' "US", whether or not that is listed.
            QAcmbRegions.Text = If(allRegions.Contains(vRegion), vRegion, "US")
        End If
    End Sub

    Private Sub QAbtnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Region_Renamed = QAcmbRegions.Text
        Cancelled = False
        Close()
    End Sub

    Private Sub QAbtnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Cancelled = True
        Close()
    End Sub
End Class
