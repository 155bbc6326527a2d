' Describes one shape on a slide of a shape presentation as an entry of the graphics library,
' extending GraphicsInfo. It keeps the shape and the ID of its slide. Its image path joins the
' image folder with a name built from that slide ID, the shape's current Id and the image
' extension. Rename writes the new name to both the shape and Title, then saves the owning
' presentation. Copy puts the shape on the clipboard. Renaming is offered only to the admin
' product, and an error while checking gives False.
Imports DMLinkLib
Imports DMUtilities
Imports Microsoft.Office.Interop
Imports System.IO
Imports EvtaTra.Utilities
Imports System.Runtime.InteropServices.Marshal


Namespace DMPresLinkPPT
	Partial Public Class cShapeInfo
		Inherits GraphicsInfo

		Const DMPicFormat = 4

        Private ReadOnly gSlideID As Integer
        Private ReadOnly gShape As PowerPoint.Shape

        ''' <summary>
        ''' A shape of a slide of the shape presentation vSourcePresFullName; its image lies in
        ''' vImageFolder.
        ''' </summary>
        Public Sub New(vSourcePresFullName As String, vCategory As String, vShape As PowerPoint.Shape, vImageFolder As String)
            ' The shape name becomes the base title, and the shape-image extension is fixed from
            ' mConst.
            MyBase.New(vSourcePresFullName, vShape.Name, vCategory, mConst.dmInsertShapeImgExt, vImageFolder)
            gShape = vShape
            ' The slide ID is captured once here, while the shape Id is read again each time the
            ' image path is built.
            gSlideID = vShape.Parent.SlideID
        End Sub

        Public Function GetShape() As PowerPoint.Shape
            Return gShape
        End Function

        ''' <summary>
        ''' Gives the shape the new name in its presentation and saves the presentation.
        ''' </summary>
        Public Sub Rename(vNewTitle As String)
            GetShape().Name = vNewTitle
            Title = vNewTitle
            ' Saving makes the new name persist in the source presentation. If the save fails, the
            ' in-memory name and Title are already changed.
            GetSourceSlide().Parent.Save()
        End Sub

        Private Function GetShapePath() As String
            Return ImageFullPath()
        End Function
        Public Overrides ReadOnly Property FullPath As String
            Get
                Return GetShapePath()
            End Get
        End Property
        Public Overrides ReadOnly Property GraphicObject As Object
            Get
                Return GetShape()
            End Get
        End Property

        Private Function ImageFullPath() As String
            Return Path.Combine(gImageFolder, ConcatShapeImageName(gSlideID, GetShape().Id, gImageFileExtension))
        End Function

	    Private Function GetSourceSlide() As PowerPoint.Slide
	        ' GraphicObject is the shape, so Parent (late-bound) is the slide that holds it.
	        Return GraphicObject.Parent
		End Function
        Public Overrides Sub Copy()
            GetShape().Copy()
        End Sub

        Public Overrides Function CanRename() As Boolean
            Try
                ' Any exception from the product query is logged, and renaming is then refused.
                Return oDMVBLib.iProduct.Admin
            Catch ex As Exception
                Logger.LogError(ex)
                Return False
            End Try
        End Function
    End Class

End Namespace
