' Defines the common shape of every precedent: an application proxy required at construction, and
' a Range that each subclass supplies. Value, Address and FullAddress are all derived from Range.
' Each getter catches and logs any exception and returns Nothing or an empty string instead of
' throwing.
Imports EvtaTra.Utilities
Imports EvtaTra.Utilities.ExtensionMethods
Imports Excel = Microsoft.Office.Interop.Excel

Namespace Precedents
Public MustInherit Class PrecedentBase
#Region "Private Variables"

    Private _ApplicationProxy As ExcelApplicationProxy

#End Region

#Region "Constructors"

    Friend Sub New(application As ExcelApplicationProxy)
        ' Rejecting Nothing here means subclasses can use ApplicationProxy without checking it.
        If application Is Nothing Then Throw New ArgumentNullException("application")
        _ApplicationProxy = application
    End Sub

#End Region

#Region "Properties"

    Friend ReadOnly Property ApplicationProxy As ExcelApplicationProxy
        Get
            Return _ApplicationProxy
        End Get
    End Property

    Public MustOverride ReadOnly Property Range As Excel.Range

    Public Overridable ReadOnly Property Value As Object
        Get
            Try
                ' A value is returned only for a single-cell range, so a multi-cell range yields
                ' Nothing.
                If Range IsNot Nothing AndAlso Range.Count = 1 Then
                    Return Range.Value
                End If
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property Address As String
        Get
            Try
                If (Range IsNot Nothing) Then
                    ' The address is relative and in A1 style with no $ signs, for example B2:C3.
                    Return Range.Address(False, False, Excel.XlReferenceStyle.xlA1, False)
                End If
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property FullAddress As String
        Get
            Try
                ' A range on the active workbook gets a quoted sheet prefix with apostrophes
                ' doubled, so a sheet named Q1's Data gives 'Q1''s Data'!A1. Any other range uses
                ' the external form, which also names the workbook. A Nothing Range throws here,
                ' is caught, and yields an empty string.
                If Range.IsOnActiveWorkbook() Then
                    Return String.Format("'{0}'!{1}", Range.Worksheet.Name.Replace("'", "''"), Range.Address(False, False, Excel.XlReferenceStyle.xlA1, False))
                Else
                    Return String.Format("{0}", Range.Address(False, False, Excel.XlReferenceStyle.xlA1, True))
                End If
            Catch ex As Exception
                Logger.LogError("Error while trying to convert to fully-qualified address", ex)
            End Try

            Return String.Empty
        End Get
    End Property

#End Region

End Class
End Namespace
