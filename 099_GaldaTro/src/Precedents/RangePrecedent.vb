' Wraps a range that is already known to be a precedent. Range just returns the range given at
' construction, with no formula evaluation.
Imports Excel = Microsoft.Office.Interop.Excel

Namespace Precedents
Public Class RangePrecedent
    Inherits PrecedentBase

#Region "Private Variables"

    Private _Range As Excel.Range

#End Region

#Region "Constructors"

    Public Sub New(backingRange As Excel.Range)
        Me.New(backingRange, New ExcelApplicationProxy(mDOM.HostApp))
    End Sub

    Friend Sub New(backingRange As Excel.Range, hostApp As Excel.Application)
        Me.New(backingRange, New ExcelApplicationProxy(hostApp))
    End Sub

    Friend Sub New(backingRange As Excel.Range, hostApp As ExcelApplicationProxy)
        MyBase.New(hostApp)
        ' This check runs after the base constructor has checked the proxy, so Range never returns
        ' Nothing.
        If backingRange Is Nothing Then Throw New ArgumentNullException("backingRange")

        _Range = backingRange
    End Sub

#End Region

#Region "Public Properties"

    Public Overrides ReadOnly Property Range As Excel.Range
        Get
            Return _Range
        End Get
    End Property

#End Region

End Class
End Namespace
