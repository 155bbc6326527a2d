Imports System.Web
Imports EvtaTra.Utilities
Imports Microsoft.Office.Core
Imports DMVBLibB.Interfaces
Imports Newtonsoft.Json

Namespace DMPresLinkPPT.TemplateManagers
<CodeAnalysis.ExcludeFromCodeCoverage>
Partial Public Class ThemeFilesService
    Implements IThemeFilesService

    Private ReadOnly _templatesFileLocations As ITemplatesFileLocations
    Private ReadOnly _iXml As DMVBLibB.iXML
    Private ReadOnly _iFile As DMVBLibB.iFile

    ''' <summary>
    ''' Stores the injected collaborators unchanged, with no check for Nothing, so tests can pass
    ''' substitutes.
    ''' </summary>
    Public Sub New(templatesFileLocations As ITemplatesFileLocations, iXml As DMVBLibB.iXML, iFile As DMVBLibB.iFile)
        _templatesFileLocations = templatesFileLocations
        _iXml = iXml
        _iFile = iFile
    End Sub

End Class
End Namespace
