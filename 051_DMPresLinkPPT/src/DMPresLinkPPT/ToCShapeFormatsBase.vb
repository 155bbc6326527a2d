' Shared state for table-of-contents format holders: saved line formats keyed by number, and an
' indent mapping. IsFormatSaved looks a number up in that dictionary, and
' ReApplyIndentsForOffice07AndAbove hands the target shape to the mapping.
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
Public Class ToCShapeFormatsBase
    Protected _lineFormats As New Dictionary(Of Integer, cLineFormatInfo)
    Protected _indentMapping As New IndentMapping
    ''' <summary>
    ''' With no As clause, Indents is typed Object.
    ''' </summary>
    Public Indents

    Public ReadOnly LineFormatsCollection As New Collection

    Protected Sub New()
    End Sub

    Public Function IsFormatSaved(ByVal formatCount As Integer) As Boolean
        Return _lineFormats.ContainsKey(formatCount)
    End Function

    Public Sub ReApplyIndentsForOffice07AndAbove(ByVal targetShape As Microsoft.Office.Interop.PowerPoint.Shape)
        ' _indentMapping starts as a new IndentMapping, so it is Nothing only if a derived class
        ' clears it; in that case a warning is logged and nothing is applied.
        If (_indentMapping Is Nothing) Then
            Logger.LogWarning("Trying to re-apply left indents while the indents haven't been captured.")
            Return
        End If
        _indentMapping.ApplyToShape(targetShape)
    End Sub
End Class
End Namespace
