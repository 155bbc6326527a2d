' Single-method contract for a template-update prompt; the flag asks implementations to retry when
' the attempt fails.
Namespace DMPresLinkPPT
Public Interface ITemplateUpdatesPromptService

    Sub PromptForTemplateUpdates(retryOnFailure As Boolean)

End Interface
End Namespace
