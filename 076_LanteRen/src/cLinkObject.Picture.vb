Imports WD = Microsoft.Office.Interop.Word

Partial Public Class cLinkObject

    ''' <summary>The range of the picture in the text that the item stands on; Nothing for another kind of item.</summary>
    Friend Property InlineRange As WD.Range
        Get
            Return gInlineRange
        End Get
        Set(value As WD.Range)
            gInlineRange = value
        End Set
    End Property

End Class
