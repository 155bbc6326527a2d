' Holds copy options as plain public fields that Newtonsoft.Json writes and reads under keys
' identical to the field names, with no validation.
Imports Newtonsoft.Json
Public Class SmartCopyModel
    <JsonProperty("Intervals")> Public Intervals As String
    ''' <summary>
    ''' This is an Integer, unlike the Boolean flags around it, so its JSON value must be a number.
    ''' </summary>
    <JsonProperty("InternalValues")> Public InternalValues As Integer
    <JsonProperty("Rule")> Public Rule As String
    <JsonProperty("Skip")> Public Skip As Boolean
    <JsonProperty("Formulas")> Public Formulas As Boolean
    <JsonProperty("Values")> Public Values As Boolean
    <JsonProperty("Text")> Public Text As Boolean
    <JsonProperty("Op")> Public Op As String
    <JsonProperty("Value")> Public Value As String
    <JsonProperty("Format")> Public Format As Boolean
    <JsonProperty("Adjust")> Public Adjust As Boolean
    <JsonProperty("Show")> Public Show As Boolean
    <JsonProperty("StopAtSum")> Public StopAtSum As Boolean
End Class
