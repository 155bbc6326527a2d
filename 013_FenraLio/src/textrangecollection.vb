' A list of text ranges that acts as one text range, such as a selected row or column. Highlight,
' RevertHighlighting, Duplicate and InnerText work on every member. TableElement, GetContext,
' TagName, BuildStepByCharPos and ScrollIntoView use only the first member. The typed IsEqual and
' Overlaps overloads compare content only when both sides hold exactly one range.
Imports System.Text

''' <summary>
''' This is a cell type, it represents one or more cells
''' </summary>
Public Class TextRangeCollection
    Inherits List(Of iDMTextRange)
    Implements ITextRange

    ''' <summary>
    ''' Kept only so Duplicate can build the copy with the same helper.
    ''' </summary>
    Private _bho As iDMBHO

    Public Sub New(bho As iDMBHO)
        _bho = bho
    End Sub


    Public ReadOnly Property IsSingleRange As Boolean Implements ITextRange.IsSingleRange
        Get
            Return Me.Count = 1
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the list is empty. The members that forward to it call it directly, so
    ''' those members need at least one range.
    ''' </summary>
    Public ReadOnly Property FirstChildDMTextRange As iDMTextRange
        Get
            If Me.Count = 0 Then
                Return Nothing
            End If
            Return Me.First
        End Get
    End Property

    ''' <summary>
    ''' Each member is trimmed and followed by one space. For members " 12 " and "34" the result is
    ''' "12 34 ", with a trailing space. An empty list gives "".
    ''' </summary>
    Public ReadOnly Property InnerText As String Implements ITextRange.InnerText
        Get
            Dim retVal As New StringBuilder

            For Each t In Me
                retVal.Append(t.InnerText.Trim)
                retVal.Append(" ")
            Next

            Return retVal.ToString
        End Get
    End Property

    ''' <summary>
    ''' The interface version checks object identity only. A call whose argument is typed
    ''' TextRangeCollection binds to the content-comparing overload below instead.
    ''' </summary>
    Public Function IsEqual(textRange As ITextRange) As Boolean Implements ITextRange.IsEqual
        Return Object.ReferenceEquals(Me, textRange)
    End Function

    ''' <summary>
    ''' Two collections are compared only when each holds exactly one range. Any other case,
    ''' including two equal multi-range collections, gives False.
    ''' </summary>
    Public Function Overlaps(textRangeCollection As TextRangeCollection) As Boolean
        If Not (IsSingleRange AndAlso textRangeCollection.IsSingleRange) Then
            Return False
        End If
        Return FirstChildDMTextRange.Overlaps(textRangeCollection.FirstChildDMTextRange)
    End Function

    Public Sub RevertHighlighting() Implements ITextRange.RevertHighlighting
        For Each range In Me
            range.RevertHighlighting()
        Next
    End Sub

    Public Sub RevertTableBorderHighlighting() Implements ITextRange.RevertTableBorderHighlighting
    End Sub

    Public Function TableElement() As mshtml.IHTMLTable Implements ITextRange.TableElement
        Return FirstChildDMTextRange.TableElement
    End Function

    ''' <summary>
    ''' Copies each member through its own Duplicate. The new list is separate but shares _bho.
    ''' </summary>
    Public Function Duplicate() As ITextRange Implements ITextRange.Duplicate
        Dim retVal = New TextRangeCollection(_bho)

        For Each t In Me
            retVal.Add(t.Duplicate)
        Next

        Return retVal
    End Function

    Public Function GetContext(Optional wordLength As Integer = 5) As String Implements ITextRange.GetContext
        Return FirstChildDMTextRange.GetContext(wordLength)
    End Function

    Public ReadOnly Property TagName As String Implements ITextRange.TagName
        Get
            Return FirstChildDMTextRange.TagName
        End Get
    End Property

    Public Function BuildStepByCharPos(Optional ByRef rParentElement As mshtml.IHTMLElement = Nothing, Optional vIsTableCell As Boolean = False) As DMLinkLibB.iStep Implements ITextRange.BuildStepByCharPos
        Return FirstChildDMTextRange.BuildStepByCharPos(rParentElement, vIsTableCell)
    End Function

    ''' <summary>
    ''' With one range on each side, equality is decided by the first ranges. Otherwise the result
    ''' is False.
    ''' </summary>
    Public Function IsEqual(textRangeCollection As TextRangeCollection) As Boolean
        If Not (IsSingleRange AndAlso textRangeCollection.IsSingleRange) Then
            Return False
        End If
        Return FirstChildDMTextRange.IsEqual(textRangeCollection.FirstChildDMTextRange)
    End Function

    ''' <summary>
    ''' Members are always highlighted without table structure. A True request is only logged as a
    ''' warning.
    ''' </summary>
    Public Overloads Sub Highlight(highlightColor As String, shouldHighlightTableStructure As Boolean) Implements ITextRange.Highlight
        For Each t In Me
            t.Highlight(highlightColor, False)
        Next
        If shouldHighlightTableStructure Then
            EvtaTra.Utilities.Logger.LogWarning("shouldHighlightTableStruture is set to true when calling highlight on a text range collection")
        End If
    End Sub

    ''' <summary>
    ''' Through the interface, a collection never reports an overlap. The typed overload above
    ''' handles the single-range case.
    ''' </summary>
    Public Function Overlaps(textRange As ITextRange) As Boolean Implements ITextRange.Overlaps
        Return False
    End Function

    Public Sub ScrollIntoView(scrollOption As mHTML.dmSrollIntoViewOption) Implements ITextRange.ScrollIntoView
        FirstChildDMTextRange.ScrollIntoView(scrollOption)
    End Sub

    ''' <summary>
    ''' Uses the space-joined InnerText, so it carries the same trailing space.
    ''' </summary>
    Public ReadOnly Property CultureDependentContent As String Implements SDMUtilities.Models.ICultureDependent.CultureDependentContent
        Get
            Return InnerText
        End Get
    End Property

End Class
