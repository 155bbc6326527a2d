Namespace DMPresLinkPPT
''' <summary>
''' Progress meter that never shows anything. Every call returns S_OK, so work that needs a meter
''' can run silently.
''' </summary>
Public Class SilentModeProgressMeter
    Implements BelreVo.Utilities.OfficeProgressMeter.ICancelableProgressMeter
    ''' <summary>
    ''' Never raised by this class.
    ''' </summary>
    Public Event OnCancelled As EventHandler(Of System.EventArgs) Implements BelreVo.Utilities.OfficeProgressMeter.ICancelableProgressMeter.OnCancelled

    ''' <summary>
    ''' The title, status, indeterminate flag, window handle and cancelable flag are all ignored and
    ''' nothing is stored, so later calls need no prior Start and may come in any order.
    ''' </summary>
    Public Function Start(ByVal title As String, ByVal status As String, ByVal indeterminate As Boolean, ByVal hWnd As Integer, Optional ByVal cancelable As Boolean = False) As BelreVo.Interop.OfficeProgressMeter.PROGRESSMETER_RESULT Implements BelreVo.Interop.OfficeProgressMeter.IProgressMeter.Start
        Return BelreVo.Interop.OfficeProgressMeter.PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_S_OK
    End Function

    ''' <summary>
    ''' Status text and value are both discarded without a range check, so any byte from 0 to 255
    ''' still yields S_OK.
    ''' </summary>
    Public Function Update(ByVal status As String, ByVal value As Byte) As BelreVo.Interop.OfficeProgressMeter.PROGRESSMETER_RESULT Implements BelreVo.Interop.OfficeProgressMeter.IProgressMeter.Update
        Return BelreVo.Interop.OfficeProgressMeter.PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_S_OK
    End Function

    ''' <summary>
    ''' Takes only the text half of an update and, like Update, keeps no state between calls.
    ''' </summary>
    Public Function UpdateStatus(ByVal status As String) As BelreVo.Interop.OfficeProgressMeter.PROGRESSMETER_RESULT Implements BelreVo.Interop.OfficeProgressMeter.IProgressMeter.UpdateStatus
        Return BelreVo.Interop.OfficeProgressMeter.PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_S_OK
    End Function

    ''' <summary>
    ''' The value is dropped, so a caller that loops on progress sees the same S_OK on every step.
    ''' </summary>
    Public Function UpdateProgress(ByVal value As Byte) As BelreVo.Interop.OfficeProgressMeter.PROGRESSMETER_RESULT Implements BelreVo.Interop.OfficeProgressMeter.IProgressMeter.UpdateProgress
        Return BelreVo.Interop.OfficeProgressMeter.PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_S_OK
    End Function

    ''' <summary>
    ''' Always false, so callers never see a cancel.
    ''' </summary>
    Public Function IsCanceled() As Boolean Implements BelreVo.Utilities.OfficeProgressMeter.ICancelableProgressMeter.IsCanceled
        Return False
    End Function

    ''' <summary>
    ''' Warnings are neither shown nor recorded here, so a caller that relies on Warn to tell the
    ''' user of a problem gives no visible sign in silent mode.
    ''' </summary>
    Public Function Warn(ByVal warning As String) As BelreVo.Interop.OfficeProgressMeter.PROGRESSMETER_RESULT Implements BelreVo.Interop.OfficeProgressMeter.IProgressMeter.Warn
        Return BelreVo.Interop.OfficeProgressMeter.PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_S_OK
    End Function

    ''' <summary>
    ''' Returns S_OK whatever the value of force.
    ''' </summary>
    Public Function Complete(Optional ByVal force As Boolean = False) As BelreVo.Interop.OfficeProgressMeter.PROGRESSMETER_RESULT Implements BelreVo.Interop.OfficeProgressMeter.IProgressMeter.Complete
        ' With no window to close, this can be called repeatedly, or without any Start, and the
        ' result does not change.
        Return BelreVo.Interop.OfficeProgressMeter.PROGRESSMETER_RESULT.PROGRESSMETER_RESULT_S_OK
    End Function
End Class
End Namespace
