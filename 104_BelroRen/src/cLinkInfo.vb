' Presents one part of a linked item as a piece for comment export and listings. Init pulls the
' part, its source, the source's document definition and the Excel-side item from the linked item,
' and the properties then read through these. Source-based values fall back to "" when there is no
' source, while the cell properties depend on the Excel item that Init found. FullAddress is the
' key CommentHelper uses to group pieces into cell comments.
Imports DMLinkLibB

Public Class cLinkInfo
    Implements DMInterfaces.ILinkedItemPiece

    Private _pieceStart As Integer
    Private _pieceValue As String

    Private gDocDefns As iDocDefns
    Private gURI As cURI

    Private _linkedPart As iLinkedPart
    Private _xlItem As iLinkedItemXL
    Private _source As iSource
    Private _linkedItem As iLinkedItem

    ''' <summary>
    ''' This is set by Init from the part's source, and stays Nothing when the part has no source.
    ''' </summary>
    Public Defn As iDocDefn 'Corresponding to the piece
    ''' <summary>
    ''' The 1-based index of this part within the linked item's LinkedParts.
    ''' </summary>
    Public PartPosition As Integer

    Private _deleted As Boolean
    Public Property Deleted As Boolean Implements DMInterfaces.ICommentExportable.Deleted
        Get
            Return _deleted
        End Get
        Set(value As Boolean)
            _deleted = value
        End Set
    End Property

    Public Function IsWithinRange(range As Object) As Boolean Implements DMInterfaces.ICommentExportable.IsWithinRange
        ' Like every cell-based member, this reads through XLItem, which Init leaves Nothing when
        ' the linked item has no Excel-side item.
        Return XLItem.IsInRange(range)
    End Function

    Public ReadOnly Property ExternalAddress As String Implements DMInterfaces.ICommentExportable.ExternalAddress
        Get
            Return XLItem.ExternalAddress
        End Get
    End Property

    Public ReadOnly Property ParentCell Implements DMInterfaces.ILinkedItemPiece.ParentCell
        Get
            Return XLItem.Range
        End Get
    End Property

    Public ReadOnly Property ParentLinkedItem Implements DMInterfaces.ILinkedItemPiece.ParentLinkedItem
        Get
            Return LinkedItem
        End Get
    End Property

    Public ReadOnly Property IsCommentOrContext As Boolean Implements DMInterfaces.ILinkedItemPiece.IsCommentOrContext
        Get
            ' A part is treated as a comment or context only when its part type is
            ' dmCommentOrContextPart.
            Return LinkedPart.PartType = iLinkedPart.LinkedPartType.dmCommentOrContextPart
        End Get
    End Property

    Public Property Source() As iSource
        Get
            Return _source
        End Get
        Set(value As iSource)
            _source = value
        End Set
    End Property

    Public Property LinkedItem() As iLinkedItem
        Get
            Return _linkedItem
        End Get
        Set(value As iLinkedItem)
            _linkedItem = value
        End Set
    End Property

    Public Property XLItem() As iLinkedItemXL
        Get
            Return _xlItem
        End Get
        Set(value As iLinkedItemXL)
            _xlItem = value
        End Set
    End Property

    Public Property LinkedPart() As iLinkedPart
        Get
            Return _linkedPart
        End Get
        Set(value As iLinkedPart)
            _linkedPart = value
        End Set
    End Property

    Public Property PieceValue As String Implements DMInterfaces.ILinkedItemPiece.PieceValue
        Get
            Return _pieceValue
        End Get
        Set(value As String)
            _pieceValue = value
        End Set
    End Property

    Public ReadOnly Property Creator As String Implements DMInterfaces.ICreatorAwareContent.Creator
        Get
            ' This does not come from the part: every piece reports the user running the code, so
            ' exported headings show the current user.
            Return DMUtilities.Globals.CurrentEnvironmentUserName
        End Get
    End Property

    Public Property PieceStart As Integer Implements DMInterfaces.ILinkedItemPiece.PieceStart
        Get
            Return _pieceStart
        End Get
        Set(value As Integer)
            _pieceStart = value
        End Set
    End Property

    Public ReadOnly Property CommentController As DMInterfaces.ICommentController Implements DMInterfaces.ILinkedItemPiece.CommentController
        Get
            ' The linked item itself acts as the comment controller.
            Return LinkedItem
        End Get
    End Property

    Private Sub ParseFormulaPiece(formulaPiece As GaldaTro.iFormula.FmlaPiece, vLinkedPart As iLinkedPart)
        If vLinkedPart.CurrentValue.ToString.StartsWith("-") Then 'When using refresh current, the current value replace comes here to handle pieces including minus sign
            _pieceStart = formulaPiece.StartPos - 1
            _pieceValue = formulaPiece.PrecedingOperator & formulaPiece.ThePiece
        Else
            _pieceStart = formulaPiece.StartPos
            _pieceValue = formulaPiece.ThePiece
        End If
    End Sub

    Public ReadOnly Property DocDefns As iDocDefns
        Get
            Return gDocDefns
        End Get
    End Property

    ''' <summary>
    ''' Takes the linked item's part at vPartPosition (1-based): its source, the source's document
    ''' definition, the item's cell, and the part's current value as the piece.
    ''' </summary>
    Public Sub Init(vLinkedItem As iLinkedItem, vPartPosition As Integer, Optional vDocDefns As iDocDefns = Nothing)
        LinkedItem = vLinkedItem
        PartPosition = vPartPosition
        gDocDefns = vDocDefns
        ' LinkedPart must be set before Source and Defn, which are read from it.
        LinkedPart = vLinkedItem.LinkedParts.Item(vPartPosition)
        Source = LinkedPart.Source
        If Source IsNot Nothing Then Defn = Source.DocDefn
        ' TryCast gives Nothing instead of an error when the application item is not an
        ' iLinkedItemXL.
        XLItem = TryCast(vLinkedItem.AppLinkedItem, iLinkedItemXL)
        ' A part with no current value gets "" as its piece.
        _pieceValue = If(LinkedPart.CurrentValue Is Nothing, "", LinkedPart.CurrentValue.ToString())
    End Sub

    ''' <summary>
    ''' The piece's class, as the comment export and the task pane tell links from comments.
    ''' </summary>
    Public ReadOnly Property LinkClass As String Implements DMInterfaces.ILinkedItemPiece.LinkClass
        Get
            ' TypeName gives the runtime class name, so this is "cLinkInfo" for this class.
            Return TypeName(Me)
        End Get
    End Property

    Public ReadOnly Property FullItemText As String Implements DMInterfaces.ILinkedItemPiece.FullItemText
        Get
            ' Reads the linked item's default member with False, and the result is returned as a
            ' String.
            Return LinkedItem(False)
        End Get
    End Property

    Public ReadOnly Property SourceFileFullName As String Implements DMInterfaces.ILinkedItemPiece.SourceFileFullName
        Get
            ' Only the first document location is used, since the collection is 1-based; a missing
            ' definition or an empty location list gives "".
            If Defn Is Nothing OrElse Defn.DocLocations.Count = 0 Then Return ""
            Return CStr(Defn.DocLocations(1))
        End Get
    End Property

    Public ReadOnly Property SourceFileName As String Implements DMInterfaces.ILinkedItemPiece.SourceFileName
        Get
            ' An empty full name gives an empty file name.
            Return System.IO.Path.GetFileName(SourceFileFullName)
        End Get
    End Property

    Public ReadOnly Property SourceContext As String Implements DMInterfaces.ILinkedItemPiece.SourceContext
        Get
            Return If(Source Is Nothing, "", Source.Context)
        End Get
    End Property

    Public ReadOnly Property Created As String Implements DMInterfaces.ILinkedItemPiece.Created
        Get
            ' Times are turned into text with ToString, so their format follows the current
            ' culture.
            Return If(Source Is Nothing, "", Source.CreateTime.ToString())
        End Get
    End Property

    Public ReadOnly Property Updated As String Implements DMInterfaces.ILinkedItemPiece.Updated
        Get
            Return If(Source Is Nothing, "", Source.UpdateTime.ToString())
        End Get
    End Property

    Public ReadOnly Property SheetName As String Implements DMInterfaces.ILinkedItemPiece.SheetName
        Get
            Return XLItem.SheetName
        End Get
    End Property

    Public ReadOnly Property CellAddress As String Implements DMInterfaces.ILinkedItemPiece.CellAddress
        Get
            Return XLItem.CellAddress
        End Get
    End Property

    Public ReadOnly Property CellCol As String Implements DMInterfaces.ILinkedItemPiece.CellCol
        Get
            Return XLItem.CellColumn
        End Get
    End Property

    Public ReadOnly Property CellRow As String Implements DMInterfaces.ILinkedItemPiece.CellRow
        Get
            Return XLItem.CellRow
        End Get
    End Property

    Public ReadOnly Property FullAddress As String Implements DMInterfaces.ILinkedItemPiece.FullAddress
        Get
            ' The sheet name is joined unquoted to the cell address, so sheet "Data" and cell "B2"
            ' give "Data!B2"; pieces in the same cell produce equal keys.
            Return SheetName & "!" & CellAddress
        End Get
    End Property

End Class
