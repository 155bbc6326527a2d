''' <summary>
''' Splits a stored value into its document-definition index part and its encrypted link XML, and
''' keeps them with the name of the document property they came from.
''' </summary>
Friend Class cLinkDataItem
    Private Const gcDocDefnPtrLength As Short = 16

    Private gDocDefnIndexData As String
    Private gLinkXMLEncrytped As String
    Private gDocPropName As String

    Public ReadOnly Property DocPropName() As String
        Get
            Return gDocPropName
        End Get
    End Property

    Public ReadOnly Property LinkXMLEncrypted() As String
        Get
            Return gLinkXMLEncrytped
        End Get
    End Property

    Public ReadOnly Property DocDefnIndexData() As String
        Get
            Return gDocDefnIndexData
        End Get
    End Property

    Public ReadOnly Property IsPartialLinkDataItem() As Boolean
        Get
            ' The item counts as partial when any of its three parts is empty, for example when
            ' the stored value was no longer than the index part.
            Return String.IsNullOrEmpty(LinkXMLEncrypted) OrElse String.IsNullOrEmpty(DocDefnIndexData) OrElse String.IsNullOrEmpty(
                DocPropName)
        End Get
    End Property

    Friend Sub New(vDocPropName As String, vValue As String, vDocDefnPtrLength As Integer)
        gDocPropName = vDocPropName
        ' The first vDocDefnPtrLength characters form the index and the rest is the link XML; with
        ' length 16, a 20-character value splits into 16 and 4 characters.
        gDocDefnIndexData = Left(vValue, vDocDefnPtrLength)
        gLinkXMLEncrytped = Mid(vValue, vDocDefnPtrLength + 1)
    End Sub
End Class
