' Carries two integer axis settings and a show flag for Newtonsoft.Json.
Imports Newtonsoft.Json
Public Class SmartFormulaModel
    <JsonProperty("AxisFormula")> Public AxisFormula As Integer
    <JsonProperty("AxisReference")> Public AxisReference As Integer
    <JsonProperty("Show")> Public Show As Boolean
End Class
