' Represents a user comment attached to a linked item in a spreadsheet cell and exposes it through
' ILinkedItemComment. Every location property (sheet, address, row, column, range) is read live
' from the parent linked item's ExcelCellInfo. The parent must therefore be set, by the
' two-argument constructor or SetParentLinkedItem, before any of them is read; the parameterless
' constructor leaves it Nothing. Dates are held as tick counts, the Date properties convert on
' each read and write, and any write of Content or PieceValue restamps the modification time.
Imports DMInterfaces
Imports DMUtilities
Imports DMVBLibB
Public Class CommentEntry
Implements ILinkedItemComment

    Private _content As String

    ''' <summary>
    ''' Reads through to the parent on every call rather than caching, so a parent replaced through
    ''' SetParentLinkedItem takes effect at once; with no parent set this throws a
    ''' NullReferenceException.
    ''' </summary>
    Private ReadOnly Property CellInfo() As IExcelCellInfo
        Get
            Return _parentLinkedItem.ExcelCellInfo
        End Get
    End Property

    ''' <summary>
    ''' Returns the same parent reference as ParentLinkedItem, typed as ICommentController.
    ''' </summary>
    Public ReadOnly Property CommentController() As ICommentController Implements ILinkedItemComment.CommentController
        Get
            Return _parentLinkedItem
        End Get
    End Property
    ''' <summary>
    ''' Passes the untyped range straight to the parent's cell info for the test.
    ''' </summary>
    Public Function IsWithinRange(range As Object) As Boolean Implements ILinkedItemComment.IsWithinRange
        Return CellInfo.IsInRange(range)
    End Function
    Private _deleted As Boolean
    Public Property Deleted() As Boolean Implements ILinkedItemComment.Deleted
        Get
            Return _deleted
        End Get
        Set(ByVal Value As Boolean)
            _deleted = Value
        End Set
    End Property
    Public ReadOnly Property ExternalAddress() As String Implements ILinkedItemComment.ExternalAddress
        Get
            Return CellInfo.CellAddress
        End Get
    End Property
    Public ReadOnly Property ParentCell() As Object Implements ILinkedItemComment.ParentCell
        Get
            Return CellInfo.Range
        End Get
    End Property
    Private _parentLinkedItem As iLinkedItem


    Public ReadOnly Property ParentLinkedItem() As Object Implements ILinkedItemComment.ParentLinkedItem
        Get
            Return _parentLinkedItem
        End Get
    End Property
    Public ReadOnly Property IsCommentOrContext() As Boolean Implements ILinkedItemComment.IsCommentOrContext
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Every assignment, even one with an unchanged value, moves DateModified to the current UTC
    ''' time; writes to PieceValue come through here too.
    ''' </summary>
    Public Property Content() As String Implements ILinkedItemComment.Content
        Get
            Return _content
        End Get
        Set(ByVal Value As String)
            _content = Value
            DateModified = Date.UtcNow
        End Set
    End Property

    Private _creator As String
    Public Property Creator() As String
        Get
            Return _creator
        End Get
        Set(ByVal Value As String)
            _creator = Value
        End Set
    End Property
    ''' <summary>
    ''' The interface sees Creator read-only through this forwarder, while the writable Creator
    ''' setter is reachable only on the class.
    ''' </summary>
    Public ReadOnly Property GetCreator() As String Implements ILinkedItemComment.Creator
        Get
            Return Creator
        End Get
    End Property

    ''' <summary>
    ''' The tick counts are the stored form of both dates and the Date properties below only
    ''' convert; an entry made with the parameterless constructor keeps 0 here, which reads back as
    ''' Date.MinValue.
    ''' </summary>
    Public Property DateModifiedInTicks() As Long Implements ILinkedItemComment.DateModifiedInTicks
    Public Property DateCreatedInTicks() As Long Implements ILinkedItemComment.DateCreatedInTicks


    ''' <summary>
    ''' Only the ticks are kept, so a UTC value written here reads back with Kind Unspecified,
    ''' though its ticks still denote UTC.
    ''' </summary>
    Public Property DateModified() As Date Implements ILinkedItemComment.DateModified
        Get
            Return New Date(DateModifiedInTicks)
        End Get
        Set(ByVal Value As Date)
            DateModifiedInTicks = Value.Ticks
        End Set
    End Property
    Public Property DateCreated() As Date Implements ILinkedItemComment.DateCreated
        Get
            Return New Date(DateCreatedInTicks)
        End Get
        Set(ByVal Value As Date)
            DateCreatedInTicks = Value.Ticks
        End Set
    End Property

    Public ReadOnly Property LinkClass() As String Implements ILinkedItemComment.LinkClass
        Get
            Return "*"
        End Get
    End Property

    ''' <summary>
    ''' Alias for Content, so setting PieceValue also restamps DateModified.
    ''' </summary>
    Public Property PieceValue() As String Implements ILinkedItemComment.PieceValue
        Get
            Return Content
        End Get
        Set(ByVal Value As String)
            Content = Value
        End Set
    End Property

    ''' <summary>
    ''' A comment stands for no piece of the cell's formula: nothing reads its start.
    ''' </summary>
    Public Property PieceStart() As Integer Implements ILinkedItemComment.PieceStart

    ''' <summary>
    ''' Returns the parent's default indexed member called with False, so it needs the parent to be
    ''' set.
    ''' </summary>
    Public ReadOnly Property FullItemText() As String Implements ILinkedItemComment.FullItemText
        Get
            Return _parentLinkedItem(False)
        End Get
    End Property

    ''' <summary>
    ''' A comment reports no source file; this and the next two properties each return an empty
    ''' string.
    ''' </summary>
    Public ReadOnly Property SourceFileName() As String Implements ILinkedItemComment.SourceFileName
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property SourceFileFullName() As String Implements ILinkedItemComment.SourceFileFullName
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property SourceContext() As String Implements ILinkedItemComment.SourceContext
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Formatted by Date.ToString under the current culture, so the text varies between machines;
    ''' Updated does the same for DateModified.
    ''' </summary>
    Public ReadOnly Property Created() As String Implements ILinkedItemComment.Created
        Get
            Return DateCreated.ToString()
        End Get
    End Property

    Public ReadOnly Property Updated() As String Implements ILinkedItemComment.Updated
        Get
            Return DateModified.ToString()
        End Get
    End Property

    Public ReadOnly Property SheetName() As String Implements ILinkedItemComment.SheetName
        Get
            Return CellInfo.SheetName
        End Get
    End Property


    Public ReadOnly Property CellAddress() As String Implements ILinkedItemComment.CellAddress
        Get
            Return CellInfo.CellAddress
        End Get
    End Property

    Public ReadOnly Property CellCol() As String Implements ILinkedItemComment.CellCol
        Get
            Return CellInfo.CellColumn
        End Get
    End Property

    Public ReadOnly Property CellRow() As String Implements ILinkedItemComment.CellRow
        Get
            Return CellInfo.CellRow
        End Get
    End Property

    ''' <summary>
    ''' Joins sheet and address with "!", e.g. sheet Sheet1 and address B3 give Sheet1!B3.
    ''' </summary>
    Public ReadOnly Property FullAddress() As String Implements ILinkedItemComment.FullAddress
        Get
            Return SheetName & "!" & CellAddress
        End Get
    End Property


    ''' <summary>
    ''' Assigning Content already stamps DateModified; the explicit stamps below then set both
    ''' dates, each read from the clock separately, so they can differ by a few ticks.
    ''' </summary>
    Public Sub New(ByVal vContent As String, parentLinkedItem As iLinkedItem)
        Content = vContent

        _creator = Globals.CurrentEnvironmentUserName
        DateModified = Date.UtcNow
        DateCreated = Date.UtcNow
        _parentLinkedItem = parentLinkedItem
    End Sub
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Attaches or replaces the parent; needed after the parameterless constructor before any
    ''' cell-based property is read.
    ''' </summary>
    Public Sub SetParentLinkedItem(vParentLinkedItem As iLinkedItem)
        _parentLinkedItem = vParentLinkedItem
    End Sub
    ''' <summary>
    ''' Serializes the whole entry through XmlHelper.ToXElement and adds it under whatever element
    ''' xml currently points at, so the caller positions xml first.
    ''' </summary>
    Public Sub AppendToXml(xml As iXML)
        xml.AppendElementToCurrentElement(XmlHelper.ToXElement(Of CommentEntry)(Me))

    End Sub


End Class
