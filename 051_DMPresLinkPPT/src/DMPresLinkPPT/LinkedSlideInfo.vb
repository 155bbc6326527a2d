' Captures the link details stored on a PowerPoint slide as a read-only ILinkedSlide. The
' constructor reads the slide's source tag and parses it once through the library's linked-slide
' object. It then copies each value into a field, so the properties keep returning that snapshot
' even if the slide's tag changes later.
Imports BelreVo.Utilities.Office.PowerPoint.Interfaces

Namespace DMPresLinkPPT
    Public Class LinkedSlideInfo
        Implements ILinkedSlide
        Private ReadOnly _title As String
        Private ReadOnly _category As String
        Private ReadOnly _sourceFile As String
        Private ReadOnly _templateName As String
        Private ReadOnly _isLocatedInDMTemplateFolder As Boolean
        Public Sub New(vSlide As Microsoft.Office.Interop.PowerPoint.Slide)

            ' PowerPoint returns an empty string for a tag that was never set, which is how an
            ' unlinked slide shows up here.
            Dim strSourceFile As String = vSlide.Tags("SlideSourceFile")
            ' In Visual Basic, comparing with "" also matches Nothing, so a missing tag and an
            ' empty tag are both rejected.
            If (strSourceFile = "") Then
                Throw New ApplicationException("Slide passed in is not linked.")
            End If
            Dim objSrcFile As New DMVBLibB.iSrcFileLinkedSlide
            ' The tag's value is parsed as XML, and nothing here catches an exception from
            ' LoadXML, so a failure reaches the caller and no object is built.
            objSrcFile.LoadXML(strSourceFile)
            _title = objSrcFile.Title
            _category = objSrcFile.Category
            _sourceFile = objSrcFile.FileName
            _templateName = objSrcFile.TemplateName
            _isLocatedInDMTemplateFolder = objSrcFile.LocatedInDMTemplateFolder
        End Sub
        Public ReadOnly Property Title As String Implements ILinkedSlide.Title
            Get
                Return _title
            End Get
        End Property
        Public ReadOnly Property Category As String Implements ILinkedSlide.Category
            Get
                Return _category
            End Get
        End Property
        Public ReadOnly Property SourceFile As String Implements ILinkedSlide.SourceFile
            Get
                Return _sourceFile
            End Get
        End Property
        Public ReadOnly Property TemplateName As String Implements ILinkedSlide.TemplateName
            Get
                Return _templateName
            End Get
        End Property
        Public ReadOnly Property IsLocatedInDMTemplateFolder As Boolean Implements ILinkedSlide.IsLocatedInDMTemplateFolder
            Get
                Return _isLocatedInDMTemplateFolder
            End Get
        End Property
    End Class
End Namespace
