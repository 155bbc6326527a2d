' Loads a dictionary of image names from the given XML file.
Namespace DMPresLinkPPT
Public Interface INamesAndTitlesFromXmlLoader
    Function GetImageNamesFromXmlFile(XMLFullName As String) As Generic.Dictionary(Of String, String)
End Interface
End Namespace
