' Holds one named piece of text with an optional identifier, and maps each property to JSON
' through Newtonsoft attributes.
Imports Newtonsoft.Json

Namespace DMPresLinkPPT.PitchFlair.Inputs
	Public Class InputInfo
		
        <JsonProperty()>
        Public Property ID As String
		
        <JsonProperty()>
        Public Property Name As String
		
        <JsonProperty()>
        Public Property [Text] As String
		
		Public Sub New(ByVal name As String, ByVal text As String, Optional ByVal id As String = Nothing)
			Me.ID = id
			Me.Name = name
			Me.Text = text
		End Sub

		''' <summary>
		''' Lets a JSON deserializer create the object before it fills the properties.
		''' </summary>
		Public Sub New()
		End Sub
		
	End Class
End Namespace
