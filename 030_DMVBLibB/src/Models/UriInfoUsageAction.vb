' Usage action that carries an action id and a set of link-source infos, reporting one property
' dictionary per distinct info.
Imports DMUtilities.Models
Imports DMVBLibB.Extensions

Namespace Models
Public Class UriInfoUsageAction
    Implements IUsageAction

    Public Sub New(actionId As ActionId, Optional uriInfos As IEnumerable(Of SrcLmUriInfo) = Nothing)
        Me.ActionId = actionId
        ' The HashSet drops duplicates by SrcLmUriInfo equality, so two links with the same type
        ' and host yield one entry.
        Me.UriInfos = If(uriInfos Is Nothing,
                         New HashSet(Of SrcLmUriInfo),
                         New HashSet(Of SrcLmUriInfo)(uriInfos))
    End Sub

    Public Property ActionId As ActionId Implements IUsageAction.ActionId

    Private Property UriInfos As HashSet(Of SrcLmUriInfo)

    Public Function BuildUsageProps() As IEnumerable(Of Dictionary(Of String, String)) Implements IUsageAction.BuildUsageProps
        Return UriInfos.Select(Function(info) ToUsageProperties(info))
    End Function
End class
End Namespace
