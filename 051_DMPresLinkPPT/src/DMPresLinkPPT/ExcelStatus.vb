' Finds a running Excel application when the object is built and keeps it as a COM reference with
' a locate code saying whether one was found. GetObject is tried first. If it throws, the fallback
' lookup is used, and the exception text is kept. Callers read CanLinkToExcel or ExcelAppReference
' after construction. Disposal releases the reference.
Imports System.Runtime.InteropServices
Imports EvtaTra
Namespace DMPresLinkPPT
Public Class ExcelStatus
    Inherits EvtaTra.DisposableBase
    Private _instancingErrorMessage As String
    Private _locateResult As Integer
    Private _excelAppReference As Object
    Private _instancingLocateResult As Integer

    Public ReadOnly Property LocateResult As Integer
        Get
            Return _locateResult
        End Get
    End Property

    Public ReadOnly Property ExcelAppReference As Object
        Get
            Return _excelAppReference
        End Get
    End Property

    Public ReadOnly Property InstancingLocateResult As Integer
        Get
            Return _instancingLocateResult
        End Get
    End Property

    Public ReadOnly Property InstancingErrorMessage As String
        Get
            Return _instancingErrorMessage
        End Get
    End Property

    Public ReadOnly Property CanLinkToExcel As Boolean
        Get
            Return _excelAppReference IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Asks for the Excel that runs: its application when one is found (dmLocateOK), else
    ''' dmLocateXLClosed, with the message of the error the question gave, if any.
    ''' </summary>
    Public Sub New()
        Try
            _excelAppReference = GetObject(, "Excel.Application")
        Catch ex As Exception
            ' Where the running-object table has none (Mono), the Excel the add-in runs (mXLA).
            _excelAppReference = mXLA.GetOpenXL(False)
            _instancingErrorMessage = ex.Message
        End Try
        ' The code comes only from whether a reference was obtained. A fallback that returns
        ' Nothing still gives dmLocateXLClosed, and the error message is kept even when the
        ' fallback succeeds.
        _locateResult = If(_excelAppReference Is Nothing, DMVBLibB.iVBLibConst2.dmLocateXLClosed, DMVBLibB.iVBLibConst2.dmLocateOK)
        _instancingLocateResult = _locateResult
    End Sub

#Region "Dispose Leading to release EntryProfileExcelApp if it was referenced"
    Protected Overrides Sub OnDispose()
        Try
            If _excelAppReference IsNot Nothing Then
                ' ReleaseComObject applies only to runtime-callable wrappers, hence the
                ' IsComObject check. Clearing the field makes CanLinkToExcel return False after
                ' disposal.
                If Marshal.IsComObject(_excelAppReference) Then Marshal.ReleaseComObject(_excelAppReference)
                _excelAppReference = Nothing
            End If
        Catch ex As Exception
            ' A failure while releasing is logged rather than propagated out of disposal.
            Utilities.Logger.LogError(ex)
        End Try
    End Sub
#End Region

End Class
End Namespace
