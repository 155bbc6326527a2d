' Contract for resolving which file version a link source should use.
Imports BelreVo.Office.Productivity.Core
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models
Imports BelreVo.Interop
Imports ILinkHealer = BelreVo.Office.Productivity.Core.Clients.SharePointOnline.ILinkHealer
Imports DMVBLibB

Namespace LinkHealing
Public Interface ILocateSourceVersionResolver
    ''' <summary>
    ''' Returns the link-healing result and the version updates together as a tuple; forRefresh, a
    ''' callback and silent (False by default) shape the call.
    ''' </summary>
    Function ResolveFileVersion(srcLm As iSrcLM, srcFile As iSrcFile, forRefresh As Boolean, applyDoNotPromptAgain As Action, Optional silent As Boolean = False) As (LinkHealingResultType, FileVersionUpdates)
End Interface
End Namespace
