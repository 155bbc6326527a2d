' A prompt contract; mDom hands an implementation to the cancelled-authentication handler.
Imports System.Windows.Forms
Imports BelreVo.Office.Productivity.Core

Namespace LinkHealing
Public Interface IFailedSharePointAuthenticationLinkHealingPrompt
    Function Show() As SharePointAuthenticationFailedLinkHealingPromptResult
End Interface
End Namespace
