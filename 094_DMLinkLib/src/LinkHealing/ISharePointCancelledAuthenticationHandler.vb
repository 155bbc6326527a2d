' Contract for handling cancelled SharePoint authentication: continue without link healing, or
' cancel.
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline
Imports BelreVo.Office.Productivity.Core

Namespace LinkHealing
Public Interface ISharePointCancelledAuthenticationHandler
    Function HandleCancelledAuthentication() As SharePointAuthenticationCancelledLinkHealingResultType
End Interface
End Namespace
