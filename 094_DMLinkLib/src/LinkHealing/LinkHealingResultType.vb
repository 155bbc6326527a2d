Namespace LinkHealing
''' <summary>
''' Overall healing outcome, including going on without SharePoint link healing.
''' </summary>
Public Enum LinkHealingResultType
    ContinueOperation
    ContinueWithoutSharePointLinkHealing
    CancelOperation
End Enum
End Namespace
