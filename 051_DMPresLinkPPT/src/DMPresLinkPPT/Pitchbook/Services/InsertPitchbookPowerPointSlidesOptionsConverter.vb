' Converts primitives-API slide-insert options into the pitchbook model used for insertion,
' resolving the API's placeholder shape reference against the active presentation. The host
' application and both lookup delegates are supplied at construction and never change afterwards.
' A missing options object yields defaults of no placeholder, grouping on and placeholder deletion
' off.
Imports DMInterfaces.Pitchbook
Imports DMPresLinkPPT.Pitchbook.Interfaces
Imports DMPresLinkPPT.ShapeTools
Imports Microsoft.Office.Interop

Namespace DMPresLinkPPT.Pitchbook.Services
	Friend Class InsertPitchbookPowerPointSlidesOptionsConverter
		Implements IInsertPitchbookPowerPointSlidesOptionsConverter

		Private ReadOnly _hostApp As PowerPoint.Application
		Private ReadOnly _getPresentation As iGlobal.TryGetActivePresentationDelegate
		Private ReadOnly _getShapeById As iGlobal.GetShapeByIdDelegate

		Friend Sub New(hostApp As PowerPoint.Application, getPresentation As iGlobal.TryGetActivePresentationDelegate, getShapeById As iGlobal.GetShapeByIdDelegate)
			_hostApp = hostApp
			_getPresentation = getPresentation
			_getShapeById = getShapeById
		End Sub

		Public Function ConvertPrimitivesApiOptions(apiOptions As DMInterfaces.Pitchbook.Models.PrimitivesApi.InsertPitchbookPowerPointSlidesOptions) As DMInterfaces.Pitchbook.Models.InsertPitchbookPowerPointSlidesOptions Implements IInsertPitchbookPowerPointSlidesOptionsConverter.ConvertPrimitivesApiOptions
			If apiOptions Is Nothing Then
				Return New DMInterfaces.Pitchbook.Models.InsertPitchbookPowerPointSlidesOptions(Nothing, True, False)
			End If
			' Resolving the placeholder first means a bad reference throws before any options
			' object is built.
			Dim placeholderShapeInfo As PowerPointShapeInfo = GetPlaceholder(apiOptions)
			Return New DMInterfaces.Pitchbook.Models.InsertPitchbookPowerPointSlidesOptions(placeholderShapeInfo, apiOptions.ShouldGroupContent, apiOptions.ShouldDeletePlaceholder)
		End Function

		Private Function GetPlaceholder(apiOptions As DMInterfaces.Pitchbook.Models.PrimitivesApi.InsertPitchbookPowerPointSlidesOptions) As PowerPointShapeInfo
			If apiOptions Is Nothing Then Return Nothing
			' With no reference or no active presentation the result has no placeholder, but a
			' reference that names no existing shape throws ArgumentException.
			If apiOptions.PlaceholderShapeRef IsNot Nothing Then
				Dim pres As PowerPoint.Presentation = _getPresentation(_hostApp)
				If pres IsNot Nothing Then
					' The slide and shape ids are converted with CInt, which throws if either
					' value does not fit an Integer.
					Dim placeholder As PowerPoint.Shape = _getShapeById(pres, CInt(apiOptions.PlaceholderShapeRef.SlideId), CInt(apiOptions.PlaceholderShapeRef.Id))
					If placeholder Is Nothing Then Throw New ArgumentException("Invalid placeholder shape reference in API slide options; shape not found")
					Return New PowerPointShapeInfo(placeholder)
				End If
			End If
			Return Nothing
		End Function
	End Class
End Namespace
