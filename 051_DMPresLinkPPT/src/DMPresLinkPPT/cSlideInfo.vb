' Describes a slide to recreate, built from one image list entry made of an image file name and a
' slide title. The constructor derives the image folder, the extension and the slide ID, which it
' parses from the file name. It then finds the slide index by scanning the opened source
' presentation for that ID. If the presentation is not open, or no slide matches, SlideIndex stays
' 0. GetSlideName and GetSlideTitle both return the title.
Imports DMLinkLib
Imports EvtaTra
Imports DMUtilities
Imports Microsoft.Office.Interop
Imports EvtaTra.Utilities
Imports System.Windows

Namespace DMPresLinkPPT
	'Value class representing slide info to recreate
	Public Class cSlideInfo
        Private gImageName As String
		Private gSlideTitle As String
		Private gSlideID As Integer
		Private gSlideIndex As Integer
		Private gSourcePres As String
		Private gCategory As String
		Private gImageFolder As String
		Private gExt As String

        ''' <summary>
        ''' A slide of vSourcePres by its image list entry (image file name, slide title); the
        ''' image name carries the slide ID after the slide prefix.
        ''' </summary>
        Public Sub New(vSourcePres As String, vCategory As String, vSlide As KeyValuePair(Of String, String))
            gSourcePres = vSourcePres
            gCategory = vCategory
            gImageName = vSlide.Key
            gSlideTitle = vSlide.Value
            gExt = IO.Path.GetExtension(vSlide.Key)
            ' The folder is looked up from the category and the presentation's full name.
            gImageFolder = mPPTDLL.ImgFolderByPresFullName(vCategory, vSourcePres, False)
            ' Every dmImgSlidePrefix occurrence is removed from the extension-less name and the
            ' rest is parsed. For example, the prefix followed by 257 gives 257. A name that does
            ' not parse leaves gSlideID at 0.
            Integer.TryParse(IO.Path.GetFileNameWithoutExtension(vSlide.Key).Replace(mConst.dmImgSlidePrefix, ""), gSlideID)
            Dim pres = DMPPTLib.iPres.OpenedPresByFullName(vSourcePres)
            ' A source that is not opened leaves SlideIndex at 0.
            If pres Is Nothing Then Return
            ' The scan does not stop at the first match; a slide ID is unique within a
            ' presentation, so at most one slide sets the index.
            For Each slide As PowerPoint.Slide In pres.Slides
                If slide.SlideID = gSlideID Then gSlideIndex = slide.SlideIndex
            Next
        End Sub

        Public ReadOnly Property SourcePres As String
            Get
                Return gSourcePres
            End Get
        End Property

        Public ReadOnly Property SlideIndex As Integer
            Get
                Return gSlideIndex
            End Get
        End Property

        Public ReadOnly Property ImageFullName As String
            Get
                ' The full image path is the image folder joined with the original file name,
                ' extension included.
                Return IO.Path.Combine(gImageFolder, gImageName)
            End Get
        End Property

        Public ReadOnly Property ImageFolder As String
            Get
                Return gImageFolder
            End Get
        End Property

        ''' <summary>
        ''' Returns the same title as GetSlideTitle.
        ''' </summary>
        Function GetSlideName() As String
			Return gSlideTitle
		End Function

		Function GetSlideTitle() As String
			Return gSlideTitle
		End Function

	End Class
End Namespace
