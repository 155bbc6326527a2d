' Adapts mPPTDLL.GetImageNamesFromXmlFile to INamesAndTitlesFromXmlLoader. The path goes straight
' through, and the dictionary comes back unchanged.
Namespace DMPresLinkPPT
Public Class XmlImageNameLoader
    Implements INamesAndTitlesFromXmlLoader

    Public Function GetImageNamesFromXmlFile(xmlFullName As String) As Dictionary(Of String, String) Implements INamesAndTitlesFromXmlLoader.GetImageNamesFromXmlFile
        Return mPPTDLL.GetImageNamesFromXmlFile(xmlFullName)
    End Function
End Class
End Namespace
