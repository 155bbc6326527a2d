Imports EvtaTra.UIControls

''' <summary>
''' Interaction logic for fUpdateNamedRangeMissing.xaml
''' </summary>
Partial Public Class fUpdateNamedRangeMissing
	Inherits VBCompatibleControls.CompatibleWindow

	Public Filename As String
	Public UseBestGuess As Boolean
	
	Public Sub New(vForChart As Boolean, vUpdateStoredLink As Boolean, vDisableLinkBox As Boolean)
		InitializeComponent()
		
		' Called after InitializeComponent, so the controls named in XAML exist when Init runs.
		Init(vForChart, vUpdateStoredLink, vDisableLinkBox)
	End Sub


	Public bYes As Boolean
	Public bNo As Boolean

	''' <summary>
	''' For a chart or a range; whether the stored link is to be updated too, and whether that
	''' may be changed.
	''' </summary>
	Private Sub Init(vForChart As Boolean, vUpdateStoredLink As Boolean, vDisableLinkBox As Boolean)
		lblIntro.Text = "The named " & If(vForChart, "chart", "range") & " of this link was not found in its source file. Use the best guess instead?"
		QArbtnThisLinkOnly.IsChecked = True
		QAchkboxUpdateLinks.IsChecked = vUpdateStoredLink
		QAchkboxUpdateLinks.IsEnabled = Not vDisableLinkBox
	End Sub

	Private Sub QAbtnYes_Click(sender As Object, e As System.Windows.RoutedEventArgs)
		bYes = True
		UseBestGuess = True
		Close()
	End Sub

	Private Sub QAbtnNo_Click(sender As Object, e As System.Windows.RoutedEventArgs)
		bNo = True
		Close()
	End Sub

	Private Sub QAbtnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
		Cancelled = True
		Close()
	End Sub
End Class
