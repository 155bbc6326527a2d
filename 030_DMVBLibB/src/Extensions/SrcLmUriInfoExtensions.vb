' Turns a link source's URI type and host into the two named usage-property entries reported for
' it.
Imports DMVBLibB.Models

Namespace Extensions
Public Module SrcLmUriInfoExtensions
    <System.Runtime.CompilerServices.Extension>
    Public Function ToUsageProperties(uriInfo As SrcLmUriInfo) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {
            {"presLinkSourceUriType", uriInfo.UriType.ToString()},
            {"presLinkSourceHost", uriInfo.Host}}
    End Function
End Module
End Namespace
