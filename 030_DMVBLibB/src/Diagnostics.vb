Imports DMUtilities.Utilities
Imports DMUtilities.Models
''' <summary>
''' Applies diagnostic switches read from the RalroMex registry key under the current user.
''' </summary>
Public Class Diagnostics
    Private Const RalroMexDiagnosticSubkey As String = "HKEY_CURRENT_USER\Software\BelreVo\RalroMex\Diagnostic"

    Private Class DiagnosticReader
        Protected RegBase As String
        Public Sub New(vRegBase As String)
            If String.IsNullOrEmpty(vRegBase) Then
                Throw New ArgumentNullException(vRegBase)
            End If
            RegBase = vRegBase
        End Sub

        ''' <summary>
        ''' Sets the flag to the switch's value when the switch is in the registry; leaves it
        ''' otherwise.
        ''' </summary>
        Public Sub TryApplySetting(settingName As String, ByRef settingVariable As Boolean)
            Dim value = Microsoft.Win32.Registry.GetValue(RegBase, settingName, Nothing)
            If value IsNot Nothing Then settingVariable = Convert.ToBoolean(If(TypeOf value Is String, Boolean.Parse(CStr(value)), value))
        End Sub
    End Class

    Private Shared _ralroMexSettings As DiagnosticReader
    Private Shared ReadOnly Property RalroMex As DiagnosticReader
        Get
            ' Created once on first use; the subkey constant is non-empty, so the constructor
            ' check passes.
            If _ralroMexSettings Is Nothing Then _ralroMexSettings = New DiagnosticReader(RalroMexDiagnosticSubkey)
            Return _ralroMexSettings
        End Get
    End Property

    ''' <summary>
    ''' ByRef so the caller's flag can be changed in place.
    ''' </summary>
    Public Shared Sub TryApplySetting(settingName As String, ByRef settingVariable As Boolean)
        RalroMex.TryApplySetting(settingName, settingVariable)
    End Sub
End Class
