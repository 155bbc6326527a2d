''' <summary>
''' Empty hot-key handler: the samples file name is always empty and every update or show call does
''' nothing.
''' </summary>
Public Class diHotKeys
    Implements DMInterfaces.IHotKeyHandler

    Public Function SamplesFileFullName() As String Implements DMInterfaces.IHotKeyHandler.SamplesFileFullName
        Return ""
    End Function

    Public Sub UpdateExamplesFile(keys As Boolean) Implements DMInterfaces.IHotKeyHandler.UpdateExamplesFile

    End Sub

    Public Sub ShowSample(rangeName As String) Implements DMInterfaces.IHotKeyHandler.ShowSample

    End Sub

    Public Sub UpdateUserSettings() Implements DMInterfaces.IHotKeyHandler.UpdateUserSettings

    End Sub

    Public ReadOnly Property DMProductName As String Implements DMInterfaces.IHotKeyHandler.DMProductName
        Get
            ' Passes through mConst.DMProductName unchanged, so the product name callers see
            ' follows that constant rather than anything set in this class.
            Return mConst.DMProductName
        End Get
    End Property

    Public ReadOnly Property OfficeVersion As String Implements DMInterfaces.IHotKeyHandler.OfficeVersion
        Get
            ' Read from HostApp.Version on each access rather than cached, so it tracks whatever
            ' HostApp reports at the time of the call.
            Return HostApp.Version
        End Get
    End Property

    Public Sub UpdateXmlAutoColorSettings() Implements DMInterfaces.IHotKeyHandler.UpdateXmlAutoColorSettings

    End Sub

    ''' <summary>
    ''' The ByRef argument is never assigned, so the caller's variable keeps the object it passed
    ''' in; the same holds for the two display methods below.
    ''' </summary>
    Public Sub DisplayKeyArray(ByRef vKeyArray As Object) Implements DMInterfaces.IHotKeyHandler.DisplayKeyArray

    End Sub

    Public Sub DisplayMacroArray(ByRef vMacroArray As Object) Implements DMInterfaces.IHotKeyHandler.DisplayMacroArray

    End Sub

    Public Sub DisplayHotKeyArray(ByRef vHotKeyArray As Object) Implements DMInterfaces.IHotKeyHandler.DisplayHotKeyArray

    End Sub

    ''' <summary>
    ''' Empty string for both values of vButtonOnly.
    ''' </summary>
    Public Function GetMenuID(vButtonOnly As Boolean) As String Implements DMInterfaces.IHotKeyHandler.GetMenuID
        Return ""
    End Function

    ''' <summary>
    ''' Both flags are discarded; nothing is stored for later calls to read.
    ''' </summary>
    Public Sub UpdateCtrlEnter(vCtrlEnter As Boolean, vCtrlShiftEnter As Boolean) Implements DMInterfaces.IHotKeyHandler.UpdateCtrlEnter

    End Sub

    ''' <summary>
    ''' This product runs no macros by hot key: nothing is run.
    ''' </summary>
    Public Function RunMacro(vMacroIndex As String, vMacroType As String) As Boolean Implements DMInterfaces.IHotKeyHandler.RunMacro
        Return False
    End Function

    ''' <summary>
    ''' False for every combination of action ID, permanent name and type; no lookup happens.
    ''' </summary>
    Public Function RunMacroByActionID(vActionID As String, vMacroPermanentName As String, vMacroType As String) As Boolean Implements DMInterfaces.IHotKeyHandler.RunMacroByActionID
        Return False
    End Function

    ''' <summary>
    ''' No event is queued or raised; the answer is False for any action ID.
    ''' </summary>
    Public Function SubmitHotKeyEvent(vActionID As String) As Boolean Implements DMInterfaces.IHotKeyHandler.SubmitHotKeyEvent
        Return False
    End Function

    ''' <summary>
    ''' Every resource name, empty or not, yields False.
    ''' </summary>
    Public Function CheckResourceFromApp(vResource As String) As Boolean Implements DMInterfaces.IHotKeyHandler.CheckResourceFromApp
        Return False
    End Function

    ''' <summary>
    ''' No paste is attempted, so the result is False in every case.
    ''' </summary>
    Public Function DoDMPasteIfNecessary() As Boolean Implements DMInterfaces.IHotKeyHandler.DoDMPasteIfNecessary
        Return False
    End Function

End Class
