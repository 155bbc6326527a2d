Namespace LinkHealing
''' <summary>
''' Overall healing outcome, including going on without SharePoint link healing.
''' </summary>
Public Enum LinkHealingResultType
    ContinueOperation
    ContinueWithoutSharePointLinkHealing
    CancelOperation
    ''' <summary>No version to resolve (a DMS file without SharePoint link healing): go on, as ContinueOperation.</summary>
    Skipped = ContinueOperation
End Enum
End Namespace
