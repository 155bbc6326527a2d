' Collects four collaborators into read-only fields, each given once to the constructor, together
' with the constant file name ImgList.xml.
Imports DMPresLinkPPT.SearchXmlFiles
Namespace DMPresLinkPPT
Public Class XmlImageGenerator
    Private ReadOnly _xmlImageNameLoader As INamesAndTitlesFromXmlLoader
    Private ReadOnly _regenerateImageXmlChecker As IRegenerateImageXmlChecker
    Private ReadOnly _imageXmlRegenerator As IImageXmlRegenerator
    Private ReadOnly _iDate2 As DMVBLibB.iDate2
    ''' <summary>
    ''' No argument is checked for Nothing; each is stored as given and can't be replaced after
    ''' construction.
    ''' </summary>
    Public Sub New(xmlImageNameLoader As INamesAndTitlesFromXmlLoader,
                   regenerateImageXmlChecker As IRegenerateImageXmlChecker,
                   imageXmlRegenerator As IImageXmlRegenerator,
                   iDate2 As DMVBLibB.iDate2)
        _xmlImageNameLoader = xmlImageNameLoader
        _regenerateImageXmlChecker = regenerateImageXmlChecker
        _imageXmlRegenerator = imageXmlRegenerator
        _iDate2 = iDate2
    End Sub
    ''' <summary>
    ''' With no access modifier, this constant is Private to the class.
    ''' </summary>
    Const gcXMLFileName As String = "ImgList.xml"
End Class
End Namespace
