' Holds a precedent known only by its address text: it reports that address, gives Nothing as its
' value and returns a range field that nothing here ever sets, so Range is always Nothing. The
' public constructor wraps the shared host application in a proxy; the Friend one accepts any
' proxy.
Imports Microsoft.Office.Interop.Excel

Namespace Precedents
Public Class DummyExternalRangePrecedent
    Inherits PrecedentBase

    Private _Address As String
    Private _Range As Range = Nothing

    Public Sub New(address As String)
        Me.New(address, New ExcelApplicationProxy(mDOM.HostApp))
    End Sub

    Friend Sub New(address As String, hostApp As ExcelApplicationProxy)
        MyBase.New(hostApp)
        _Address = address
    End Sub

    Public Overrides ReadOnly Property Value As Object
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property Address As String
        Get
            Return _Address
        End Get
    End Property

    Public Overrides ReadOnly Property Range As Range
        Get
            Return _Range
        End Get
    End Property
End Class
End Namespace
