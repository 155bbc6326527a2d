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

End Class
