' Builds a flat list of link pieces. For each linked item it adds one cLinkInfo per linked part,
' followed by that item's comments. CreateFromLinkItem wraps a single item. CreateFromLinkItems
' walks a VB Collection, gives every part the same document definitions, and unlinks items with no
' full text instead of adding them. GetDocDefns reads those definitions back from the list.
Imports System.Collections.ObjectModel
Imports DMInterfaces

''' <summary>
''' Collection of ILinkedItemPiece objects ("columns")
''' </summary>
Public Class LinkItemPieceCollection
    Inherits List(Of ILinkedItemPiece)

    ''' <summary>
    ''' Returns the definitions of the first cLinkInfo piece, skipping comment pieces. An empty
    ''' list, or one holding only comments, gives Nothing.
    ''' </summary>
    Public Function GetDocDefns() As DMLinkLibB.iDocDefns
        For Each piece As ILinkedItemPiece In Me
            Dim info As cLinkInfo = TryCast(piece, cLinkInfo)
            If info IsNot Nothing Then
                Return info.DocDefns
            End If
        Next
        Return Nothing
    End Function

    Private Shared Sub AddLinkPartsToCollection(linkedItem As DMLinkLibB.iLinkedItem, collection As LinkItemPieceCollection, Optional docDefns As DMLinkLibB.iDocDefns = Nothing)
        If linkedItem Is Nothing Then
            Return
        End If
        Dim iLinkedParts As Integer = linkedItem.LinkedParts.Count

        ' Parts are numbered from 1, so an item with 3 parts adds pieces for parts 1, 2 and 3
        ' before its comments.
        For i As Integer = 1 To iLinkedParts
            Dim newpart As New cLinkInfo()
            newpart.Init(linkedItem, i, docDefns)
            collection.Add(newpart)
        Next

        For Each comment In linkedItem.Comments
            collection.Add(comment)
        Next
    End Sub

    Public Shared Function CreateFromLinkItem(linkedItem As DMLinkLibB.iLinkedItem) As LinkItemPieceCollection
        Dim pieces As New LinkItemPieceCollection
        ' docDefns stays Nothing here, so the parts carry no document definitions.
        AddLinkPartsToCollection(linkedItem, pieces)
        Return pieces
    End Function

    Public Shared Function CreateFromLinkItems(linkedItems As Microsoft.VisualBasic.Collection, docDefns As DMLinkLibB.iDocDefns) As LinkItemPieceCollection
        Dim pieces As New LinkItemPieceCollection

        For Each linkedItem As DMLinkLibB.iLinkedItem In linkedItems
            If linkedItem IsNot Nothing Then
                ' An item whose full text is empty is unlinked and adds no pieces to the list.
                If String.IsNullOrEmpty(linkedItem.FullItemText(False)) Then
                    linkedItem.Unlink()
                Else
                    AddLinkPartsToCollection(linkedItem, pieces, docDefns)
                End If
            End If
        Next

        Return pieces
    End Function

End Class
