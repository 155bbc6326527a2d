' Asynchronously computes a template directory delta for a server path, starting from stored delta
' metadata, and can be cancelled through the token.
Imports System.Threading
Imports System.Threading.Tasks

Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models

Namespace DMPresLinkPPT.TemplateManagers
Public Interface ITemplateDirDeltaService
    Function GetTemplateDirDeltaAsync(serverPath As String, deltaMetadata As DeltaMetadata, cancellationToken As CancellationToken) As Task(Of TemplateDirDelta)
End Interface
End Namespace
