Imports WD = Microsoft.Office.Interop.Word

''' <summary>
''' The Word object that a linked item stands on (a floating shape, a picture in the text, a table
''' or a text range), and what is read of it.
''' </summary>
Partial Public Class cLinkObject

    ''' <summary>
    ''' The linked object: the shape, else the picture in the inline range (the range itself when it
    ''' holds none), else the table, else the text range; Nothing when none is set.
    ''' </summary>
    Public ReadOnly Property Object_Renamed As Object
        Get
            If gShape IsNot Nothing Then Return gShape
            If gInlineRange IsNot Nothing Then
                Dim lInlineShape As WD.InlineShape = GetInlineShapeInTable()
                If lInlineShape IsNot Nothing Then Return lInlineShape
                Return gInlineRange
            End If
            If gWordTable IsNot Nothing Then Return gWordTable
            Return gTextRange
        End Get
    End Property

    ''' <summary>The linked Word table the item stands on; Nothing for another kind of item.</summary>
    Friend Property WordTable As cWordTable
        Get
            Return gWordTable
        End Get
        Set(value As cWordTable)
            gWordTable = value
        End Set
    End Property

    ''' <summary>The linked text the item stands on; Nothing for another kind of item.</summary>
    Friend Property TextRange As WD.Range
        Get
            Return gTextRange
        End Get
        Set(value As WD.Range)
            gTextRange = value
        End Set
    End Property

    ''' <summary>The ID under which the document keeps the item's link.</summary>
    Friend LinkID As String = ""

    ''' <summary>The text range of the item (a table's or a text's); Nothing for a shape.</summary>
    Public Function MyRange() As WD.Range
        Return gTextRange
    End Function

    ''' <summary>
    ''' The item's identity: the file its source link names and the source's address in it; "" when
    ''' the item has no source link.
    ''' </summary>
    Public Function GetUID() As String
        If SrcLM Is Nothing OrElse String.IsNullOrEmpty(SrcLM.FileUIDToTry & SrcLM.FileName) Then Return ""
        Return If(String.IsNullOrEmpty(SrcLM.FileUIDToTry), SrcLM.Path & SrcLM.FileName, SrcLM.FileUIDToTry) & "|" & SrcLM.DMSheetSlide & "|" & SrcLM.AddrActual
    End Function

    ''' <summary>What the item is in Word: a picture (shape or inline), a table or a text.</summary>
    Public Function ObjectType() As Integer
        If gShape IsNot Nothing OrElse gInlineRange IsNot Nothing Then Return DMVBLibB.mConst.dmDestDMShape
        If gWordTable IsNot Nothing Then Return DMVBLibB.mConst.dmDestEmbWord
        If gTextRange IsNot Nothing Then Return DMVBLibB.mConst.dmDestText
        Return DMVBLibB.mConst.dmDestNothing
    End Function

End Class
