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

        ''' <summary>
        ''' The file name combines the slide ID and the shape ID, so each shape gets its own image
        ''' file in gImageFolder.
        ''' </summary>
        Private Function ImageFullPath() As String
            Return Path.Combine(gImageFolder, ConcatShapeImageName(gSlideID, GetShape().Id, gImageFileExtension))
        End Function

	    ''' <summary>
	    ''' This is late-bound and relies on the shape's Parent being a slide.
	    ''' </summary>
	    Private Function GetSourceSlide() As PowerPoint.Slide
	        Return GraphicObject.Parent
		End Function
        ''' <summary>
        ''' Renaming is allowed only for admins. A failure while reading the setting denies it.
        ''' </summary>
        Public Overrides Sub Copy()
            GetShape().Copy()
        End Sub

        Public Overrides Function CanRename() As Boolean
            Try
                Return oDMVBLib.iProduct.Admin
            Catch ex As Exception
                Logger.LogError(ex)
                Return False
            End Try
        End Function
    End Class

End Namespace
