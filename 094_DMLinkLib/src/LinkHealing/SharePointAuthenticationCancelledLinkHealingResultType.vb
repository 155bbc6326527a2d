' Outcomes of cancelled SharePoint authentication: go on without link healing, or cancel.
Namespace LinkHealing
Public Enum SharePointAuthenticationCancelledLinkHealingResultType
    ContinueWithoutSharePointLinkHealing
    Cancel
End Enum
End Namespace
