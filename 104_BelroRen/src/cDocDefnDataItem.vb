' Holds an encrypted XML string with its ID; Load sets both values, and the properties only read
' them back.
Imports EvtaTra.Utilities.ExtensionMethods

Friend Class cDocDefnDataItem
    Private gXMLEncrypted As String
    Private gID As String

    Public ReadOnly Property XMLEncrypted() As String
        Get
            Return gXMLEncrypted
        End Get
    End Property

    Public ReadOnly Property ID() As String
        Get
            Return gID
        End Get
    End Property

    ''' <summary>
    ''' vID is taken ByRef but is only read here.
    ''' </summary>
    Public Sub Load(ByVal vXMLEncrypted As String, ByRef vID As String)
        gXMLEncrypted = vXMLEncrypted
        gID = vID
    End Sub

End Class
