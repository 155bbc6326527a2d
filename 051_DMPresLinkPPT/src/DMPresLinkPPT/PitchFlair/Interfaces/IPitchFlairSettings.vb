' User settings in which the size restriction is read-write, while always-on-top and
' disclaimer-on-open change only through their dedicated methods.
Namespace DMPresLinkPPT.PitchFlair.Interfaces
Public Interface IPitchFlairSettings

    Property ShouldRestrictContentSize As Boolean

    ReadOnly Property AlwaysOnTop As Boolean

    ReadOnly Property ShowDisclaimerOnOpen As Boolean

    Sub DisableDisclaimerOnOpen()

    Sub SetAlwaysOnTop(value As Boolean)

End Interface
End Namespace
