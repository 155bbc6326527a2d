' Read-only pairing of a cLinkItem with a flag telling whether it is valid, exposed only through
' getters over private fields.
Namespace DMPresLinkPPT
Public Class ValidLinkedItem
    Public ReadOnly Property LinkItem() As cLinkItem
        Get
            Return _LinkItem
        End Get
    End Property
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return _IsValid
        End Get
    End Property

    Private _LinkItem As cLinkItem
    Private _IsValid As Boolean
End Class
End Namespace
