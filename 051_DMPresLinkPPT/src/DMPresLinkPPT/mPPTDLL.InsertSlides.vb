Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT
''' <summary>
''' The Insert Slides library: the template's virtual folders and the images of their decks' slides.
''' </summary>
Partial Module mPPTDLL

    ''' <summary>
    ''' The slide images of the deck, image file name to slide title: read from its image list, or
    ''' made anew (and the list written) when the deck changed since or images are missing.
    ''' </summary>
    Public Function GetNewSlideNamePairsFromXml(vPresFullName As String, vImageFolder As String, vPres As Presentation, vProgressMax As Integer, ByRef rProgressBar As ProgressBar) As Dictionary(Of String, String)
        Dim xmlFull = Path.Combine(vImageFolder, gcXMLFileName)
        Dim presDmDateTime = If(File.Exists(vPresFullName), oDMVBLib.iDate2.MakeDMDateTime(File.GetLastWriteTime(vPresFullName)), "")
        Dim previous = GetImageNamesFromXmlFile(xmlFull)
        If ShouldRegenerateImageXml(vImageFolder, presDmDateTime, xmlFull, previous.Keys.ToList()) Then
            Return GetSlideNamesAndRemakeXml(vPres, vProgressMax, rProgressBar, xmlFull, presDmDateTime)
        End If
        Return previous
    End Function

    Public Function SortBySlideIndex(vSlides As Collection) As Collection
        Dim sorted As New Collection
        For Each slideInfo In vSlides.Cast(Of cSlideInfo).OrderBy(Function(s) s.SlideIndex)
            sorted.Add(slideInfo)
        Next
        Return sorted
    End Function

    ''' <summary>
    ''' The template's virtual folders (VirtualFolders.xml beside its categories): a Folder node
    ''' per folder, with its name, whether its slides link by default, and a File node per deck.
    ''' </summary>
    Public Function LoadVirtualFolders() As List(Of cVirtualFolder)
        Dim folders As New List(Of cVirtualFolder)
        Dim xmlFullName = Path.Combine(Template.FolderPath, dmXMLVirtualFolderFileName)
        If Not File.Exists(xmlFullName) Then Return folders
        Try
            For Each folderNode In XDocument.Load(xmlFullName).Root.Elements(dmXMLFolderNode)
                folders.Add(New cVirtualFolder With {
                    .FolderName = CStr(folderNode.Attribute(dmXMLFolderAttribName)),
                    .LinkByDefault = oDMVBLib.iString.ConvertToBool(CStr(folderNode.Attribute(dmXMLFolderLinkByDefault))),
                    .Files = folderNode.Elements("File").Select(Function(f) f.Value).ToList()})
            Next
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        Return folders
    End Function
End Module
End Namespace
