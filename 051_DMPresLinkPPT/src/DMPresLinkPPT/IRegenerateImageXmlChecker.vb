Namespace DMPresLinkPPT
''' <summary>
''' Interface for the object checking whether a presentation needs to regenerate the images xml.
''' </summary>
Public Interface IRegenerateImageXmlChecker
    ''' <summary>
    ''' Only decides whether regeneration is needed. The regeneration itself belongs to
    ''' IImageXmlRegenerator.
    ''' </summary>
    Function ShouldRegenerateImageXml(ImgPath As String, DmDateTime As String, XmlFull As String, PrevItemList As Generic.List(Of String)) As Boolean
End Interface
End Namespace
