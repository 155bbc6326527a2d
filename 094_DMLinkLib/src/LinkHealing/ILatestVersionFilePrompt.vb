' Contract for a latest-version-file prompt; forUpdate defaults to True and the user's chosen
' values are returned.
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models

Namespace LinkHealing
Public Interface ILatestVersionFilePrompt
    Function ShowLatestVersionFilePrompt(path As String, originalFilename As String, latestVersionFile As LatestVersionFile, Optional forUpdate As Boolean = True) As LatestVersionFilePromptValues
End Interface
End Namespace
