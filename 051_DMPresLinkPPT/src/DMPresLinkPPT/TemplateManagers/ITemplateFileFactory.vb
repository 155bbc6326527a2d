' Creates a template file object for a client path, with an option to copy images.
Imports DMPresLinkPPT.TemplateManagers.TemplateFiles

Namespace DMPresLinkPPT.TemplateManagers
Public Interface ITemplateFileFactory
    Function Create(clientPath As String, shouldCopyImages As Boolean) As TemplateFileBase
End Interface
End Namespace
