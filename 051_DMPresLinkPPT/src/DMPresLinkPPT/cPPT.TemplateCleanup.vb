Namespace DMPresLinkPPT
    Partial Friend Class cPPT

        ''' <summary>
        ''' While set, closing a presentation also closes the hidden standard templates
        ''' (gTemplateCleanupPPT's PresentationClose); cleared, PowerPoint's closes are not followed.
        ''' </summary>
        Public Property ShouldCleanupPptTemplateFiles As Boolean
            Get
                Return gTemplateCleanupPPT IsNot Nothing
            End Get
            Set(value As Boolean)
                gTemplateCleanupPPT = If(value, HostApp, Nothing)
            End Set
        End Property
    End Class
End Namespace
