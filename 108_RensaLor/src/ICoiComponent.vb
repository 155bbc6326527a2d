''' <summary>
''' The COI component interface as the dispatcher implements it: the director's, plus the license
''' check, disconnect and dispose that Dispatcher answers for the host.
''' </summary>
Public Interface ICoiComponent
    Inherits BelreVo.Interop.CoiDirector.ICoiComponent

    Function LicenseCheck() As Boolean
    Sub AppDisconnect()
    Sub Dispose()
End Interface
