' cLinkObject represents one linked item placed in a Word document and exposes it through
' IWordLinkedItem. The item may be a floating shape, an inline shape, a text range or a
' cWordTable. The info properties forward to the SrcLM source record. Position and selection
' branch on the runtime type name of Object_Renamed, using gShape for shapes, gInlineRange for
' inline shapes and MyRange() for ranges and tables. The highlight helper picks a shape whose
' LineFormat can carry a border.
Imports BrataRex
Imports EvtaTra.Utilities
Imports BelreVo.Utilities.Office
Imports BelreVo.Utilities.Office.Word.Interfaces
Imports WD = Microsoft.Office.Interop.Word
Imports XL = Microsoft.Office.Interop.Excel
Imports PPT = Microsoft.Office.Interop.PowerPoint
Imports EvtaTra

<CLSCompliant(False)> _
Partial Public Class cLinkObject
    Implements BelreVo.Utilities.Office.Word.Interfaces.IWordLinkedItem

    Private gShape As WD.Shape
    Private gInlineRange As WD.Range
    Private gTextRange As WD.Range
    Private gWordTable As cWordTable

    ''' <summary>
    ''' Must be set before any info property or DetailType is read, since they dereference it
    ''' without a Nothing check.
    ''' </summary>
    Public SrcLM As DMVBLibB.iSrcLM
    Public DestType As Integer 'PPT - a shape in a slide; Word - a shape; an inline shape; a range; a document property
    Public Exclude As Boolean 'probably no longer needed

    Public ExhibitRange As WD.Range
    Public OrigPathToRetain As String
    Public LoadedTableHighlights As Boolean


    'descriptive type name of the linked object
    Private ReadOnly Property [Type]() As String Implements ILinkedItemInfo.Type
        Get
            ' DetailType returns a plain Integer, so it is cast to LinkedItemCategory before the
            ' lookup.
            Return LinkedItemUtilities.GetDescriptiveTypeName(CType(DetailType(), LinkedItemCategory))
        End Get
    End Property

    Private ReadOnly Property SourceFile() As String Implements ILinkedItemInfo.SourceFile
        Get
            Return SrcLM.FileName
        End Get
    End Property

    Private ReadOnly Property SourceFilePath() As String Implements ILinkedItemInfo.SourceFilePath
        Get
            Return SrcLM.Path
        End Get
    End Property

    Private ReadOnly Property LastUpdated() As String Implements ILinkedItemInfo.LastUpdated
        Get
            Return SrcLM.LastUpdate
        End Get
    End Property

    Private ReadOnly Property WarningMsg() As String Implements ILinkedItemInfo.WarningMsg
        Get
            ' No warning is ever reported for this item.
            Return Nothing
        End Get
    End Property

    'horizontal position of the object relative to the page; -1 if unknown
    Private ReadOnly Property LeftPosition() As Single Implements IWordLinkedItem.LeftPosition
        Get
            Dim lRange As WD.Range = Nothing
            ' A Shape returns its own Left directly; inline shapes, ranges and tables go through
            ' the page-relative Range query; any other type name leaves lRange Nothing and yields
            ' -1.
            Select Case TypeName(Object_Renamed)
                Case "Shape"
                    Return gShape.Left
                Case "InlineShape"
                    lRange = gInlineRange
                Case "Range", "cWordTable"
                    lRange = MyRange()
                Case Else
            End Select
            If lRange Is Nothing Then
                Return -1
            Else
                ' Information returns a Variant, so CSng converts it to the interface's Single
                ' type.
                Return CSng(lRange.Information(WD.WdInformation.wdHorizontalPositionRelativeToPage))
            End If
        End Get
    End Property

    'vertical position of the object relative to the page; -1 if unknown
    Private ReadOnly Property TopPosition() As Single Implements IWordLinkedItem.TopPosition
        Get
            Dim lRange As WD.Range = Nothing
            ' Same dispatch as LeftPosition, but on the vertical axis.
            Select Case TypeName(Object_Renamed)
                Case "Shape"
                    Return gShape.Top
                Case "InlineShape"
                    lRange = gInlineRange
                Case "Range", "cWordTable"
                    lRange = MyRange()
                Case Else
            End Select
            If lRange Is Nothing Then
                Return -1
            Else
                Return CSng(lRange.Information(WD.WdInformation.wdVerticalPositionRelativeToPage))
            End If
        End Get
    End Property

    'subroutine: to select an object
    Private Sub SelectIt() Implements ILinkedItem.SelectIt
        ' Any error while selecting is logged and swallowed rather than raised to the caller.
        On Error GoTo LError
        Select Case TypeName(Object_Renamed)
            Case "Shape"
                gShape.Select()
            Case "InlineShape"
                If gInlineRange IsNot Nothing Then gInlineRange.Select()
            Case "Range", "cWordTable"
                If MyRange() IsNot Nothing Then MyRange().Select()
            Case Else
        End Select
        Exit Sub
LError:
        Logger.LogError(Err.Description)
    End Sub

    Private Function IsSameAs(ByVal linkedItem As BelreVo.Utilities.Office.ILinkedItem) As Boolean Implements ILinkedItem.IsSameAs
        On Error GoTo ErrHandler
        ' Another ILinkedItem implementation makes this cast fail and jumps to ErrHandler; only
        ' Nothing reaches the check below.
        Dim cLink As cLinkObject = CType(linkedItem, cLinkObject)
        If cLink Is Nothing Then
            Return False
        End If
        Dim objUID As String = Me.GetUID()
        Dim cLinkObjectUID As String = cLink.GetUID()
        ' An empty UID on either side is treated as not equal rather than as a match.
        If objUID = "" OrElse cLinkObjectUID = "" Then
            'suppress the error message
            Logger.LogError("Failed to obtain the linked object's UID; couldn't complete comparison")
            Return False
        End If
        ' Both the UID and the last-update text must match, so the same link refreshed at
        ' different times is not the same item.
        Return objUID = cLinkObjectUID AndAlso Me.LastUpdated = cLink.LastUpdated
' Reached only on error; the function then returns its default value, False.
ErrHandler:
        Logger.LogError(Err.Description)
    End Function

    'FUNCTION: returns the object type constant
    Public Function DetailType() As Integer

        ' A "Tabbed Table" source or an attached cWordTable is always reported as embedded Word,
        ' whatever ObjectType() would return.
        If SrcLM.DestType = "Tabbed Table" OrElse gWordTable IsNot Nothing Then
            DetailType = DMVBLibB.iVBLibConst2.dmDestEmbWord
        Else
            DetailType = ObjectType()
        End If

    End Function

    'Locate an inline shape in gInlineRange (if any), e.g., so we can highlight its border
    Private Function GetInlineShapeInTable() As WD.InlineShape


        ' Only an inline range that lies in a table is searched; otherwise the result is Nothing.
        If gInlineRange IsNot Nothing AndAlso gInlineRange.Tables.Count > 0 Then

            Dim lWordDoc As WD.Document
            lWordDoc = gInlineRange.Document

            Dim lMyRange As WD.Range

            'wrap w/ Math.Max() to deal with cases of exactly 2 consecutive inline shapes, 2nd being ours
            lMyRange = lWordDoc.Range(gInlineRange.Start, Math.Max(gInlineRange.End, gInlineRange.Start + 1))
            ' With a collapsed range at Start=End=40 the search range becomes 40–41, so a shape at
            ' position 40 is counted; a range from 40 to 42 is used unchanged.
            If lMyRange.InlineShapes.Count > 0 Then
                ' InlineShapes is 1-based, so this takes the first inline shape in the range.
                GetInlineShapeInTable = lMyRange.InlineShapes(1)
            Else
                GetInlineShapeInTable = Nothing

            End If


        Else
            GetInlineShapeInTable = Nothing

        End If

    End Function


    ''' <summary>
    ''' Returns a boxed True or False; the ByRef outputs are assigned only on the True paths, and a
    ''' floating shape takes priority over an inline shape in a table.
    ''' </summary>
    Private Function ShouldHighlightUsingLineFormat(ByRef rTargetShape As Object, ByRef rLine As WD.LineFormat) As Object
        Try
            'Look for a shape
            If gShape IsNot Nothing Then
                rTargetShape = gShape
                rLine = gShape.Line
                Return True
            End If

            'Look for an inline shape
            Dim linlineshape As WD.InlineShape
            linlineshape = GetInlineShapeInTable()
            If linlineshape IsNot Nothing Then
                rTargetShape = linlineshape
                rLine = linlineshape.Line
                Return True
            Else
                ' Leaves the Try block and falls through to Return False, leaving the outputs
                ' untouched.
                Exit Try 'Not found
            End If
        Catch ex As Exception
            ' If reading Line fails after rTargetShape was assigned, the caller gets False but a
            ' changed rTargetShape.
            Logger.LogError(ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Per-edge border state follows: color, style, width and visibility for the left, top, right
    ''' and bottom edges.
    ''' </summary>
    Private gWasLeftEdgeOnly As Boolean
    Private gLeftBorderColor As Integer
    Private gTopBorderColor As Integer
    Private gRightBorderColor As Integer
    Private gBottomBorderColor As Integer
    Private gLeftBorderStyle As Integer
    Private gTopBorderStyle As Integer
    Private gRightBorderStyle As Integer
    Private gBottomBorderStyle As Integer
    Private gLeftBorderWidth As Integer
    Private gTopBorderWidth As Integer
    Private gRightBorderWidth As Integer
    Private gBottomBorderWidth As Integer
    Private gLeftBorderVisible As Boolean
    Private gTopBorderVisible As Boolean
    Private gRightBorderVisible As Boolean
    Private gBottomBorderVisible As Boolean
    Private gNewShapeType As Integer
    Private Const gcBorderLineStyle As Integer = 1 'wdLineStyleSingle
    Private Const gcBorderLinewidth As Integer = 18 'point
    Private Const gcTopSuffix As String = "T"
    Private Const gcLeftSuffix As String = "L"
    Private Const gcRightSuffix As String = "R"
    Private Const gcBottomSuffix As String = "B"
    Private Const gcHighlightEdgeNA As String = "na"
End Class
