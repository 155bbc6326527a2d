' Declares link-healing contracts: a public asynchronous lookup of a source's latest version file,
' plus internal ones that find it locally and list version info by directory and extension.
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models
Imports DMVBLibB

Namespace LinkHealing
Public Interface ILinkHealer
    Function GetLatestVersionFileAsync(srcLm As iSrcLM, Optional silent As Boolean = False) As Task(Of LatestVersionFile)
End Interface

Friend Interface ILocalFileVersioning
    Function GetLatestVersionFile(srcLM As iSrcLM) As LatestVersionFile
End Interface

Friend Interface ILocalFileVersionInfoRepository
    Function GetFilesInDirectory(path As String, fileExtension As String) As IEnumerable(Of FileVersionInfo)
End Interface
End Namespace
