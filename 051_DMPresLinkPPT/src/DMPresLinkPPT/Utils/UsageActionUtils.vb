Imports DMUtilities.Models
Imports DMVBLibB
Imports DMVBLibB.Models

Namespace DMPresLinkPPT.Utils

	''' <summary>
	''' Contains helper functions for working with <see cref="UriInfoUsageAction"/> objects.
	''' </summary>
Public Module UsageActionUtils
	''' <summary>
	''' Creates a UriInfoUsageAction for the given set of cSrcLM.
	''' </summary>
	Public Function CreatePowerPointUriInfoUsageAction(srcLms As IEnumerable(Of iSrcLM), localActionId As String) As UriInfoUsageAction
		' For example, localActionId "Refresh" gives ActionId("RalroMexPowerPoint",
		' "Refresh.Link").
		Dim actionId = New ActionId("RalroMexPowerPoint", $"{localActionId}{".Link"}")
		Return New UriInfoUsageAction(actionId, srcLms.Select(Function(srcLm) srcLm.UriInfo))
	End Function

	''' <summary>
	''' Creates a UriInfoUsageAction for the given cSrcLM.
	''' </summary>
	Public Function CreatePowerPointUriInfoUsageAction(srcLm As iSrcLM, localActionId As String) As UriInfoUsageAction
		' The single-item overloads wrap their argument in a one-element list, so every overload
		' ends in the IEnumerable(Of iSrcLM) version.
		Return CreatePowerPointUriInfoUsageAction(New List(Of iSrcLM) From {srcLm}, localActionId)
	End Function

	''' <summary>
	''' Creates a UriInfoUsageAction for the given set of link items.
	''' </summary>
	Public Function CreatePowerPointUriInfoUsageAction(linkItems As IEnumerable(Of cLinkItem), localActionId As String) As UriInfoUsageAction
		Return CreatePowerPointUriInfoUsageAction(linkItems.Select(Function(item) item.SrcLM), localActionId)
	End Function

	''' <summary>
	''' Creates a UriInfoUsageAction for the given link item.
	''' </summary>
	Public Function CreatePowerPointUriInfoUsageAction(linkItem As cLinkItem, localActionId As String) As UriInfoUsageAction
		Return CreatePowerPointUriInfoUsageAction(New List(Of iSrcLM) From {linkItem.SrcLM}, localActionId)
	End Function

	''' <summary>
	''' Creates usage properties for a PowerPoint UriInfo with a 'templating' tag
	''' </summary>
	Public Function GetTemplatingUsageProperties(fileInfos As Dictionary(Of String, SrcLmUriInfo)) As IEnumerable(Of Dictionary(Of String, String))
		' A Nothing input returns Nothing rather than an empty list, so callers must check for
		' both.
		If fileInfos Is Nothing Then Return Nothing
		' Yields one property dictionary per entry, keyed by the full path. ToList materialises it
		' so later enumeration does not rerun the Select.
		Return fileInfos.Select(
			Function(fileInfo)
				Return New Dictionary(Of String, String) From {
					{"presLinkSourceUriType", fileInfo.Value.UriType.ToString},
					{"presLinkSourceHost", fileInfo.Value.Host},
					{"presLinkSourceFullPath", fileInfo.Key}
				}
			End Function).ToList
	End Function
End Module

End Namespace
