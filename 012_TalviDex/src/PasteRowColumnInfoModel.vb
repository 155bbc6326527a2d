' Holds six yes/no options for pasting rows or columns, each read from and written to the JSON key
' of the same name.
Imports Newtonsoft.Json

Public Class PasteRowColumnInfoModel

    <JsonProperty("Rows")>
    Public Rows As Boolean

    <JsonProperty("Columns")>
    Public Columns As Boolean

    <JsonProperty("Size")>
    Public Size As Boolean

    <JsonProperty("Hidden")>
    Public Hidden As Boolean

    <JsonProperty("Grouped")>
    Public Grouped As Boolean

    <JsonProperty("Show")>
    Public Show As Boolean

End Class
