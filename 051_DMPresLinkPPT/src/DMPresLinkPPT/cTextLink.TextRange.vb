Imports DMPPTLib
Imports DMVBLibB.iConst2
Imports DMVBLibB.iVBLibConst2
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.PowerPoint
Imports System.Windows.Forms
Imports System.Web
Imports System.Runtime.InteropServices

Namespace DMPresLinkPPT
    <ComVisible(False)>
    Partial Class cTextLink

        Public ReadOnly Property TextRange As PowerPoint.TextRange
            Get
                Return _textRange
            End Get
        End Property

        ''' <summary>
        ''' The slide that holds the linked shape.
        ''' </summary>
        Public ReadOnly Property Slide As PowerPoint.Slide
            Get
                Return TryCast(Shape.Parent, PowerPoint.Slide)
            End Get
        End Property

        ''' <summary>
        ''' True when the selected text lies in the linked shape and touches the linked text.
        ''' </summary>
        Public Overridable Function IsSelected() As Boolean
            Dim selectedTR As PowerPoint.TextRange = GetSelectedTextRangeInLinkedShape()
            If selectedTR Is Nothing Then Return False
            Return IsTextRangeInLinkedText(selectedTR)
        End Function

        Public Sub SelectIt()
            TextRange.Select()
        End Sub

    End Class

End Namespace
