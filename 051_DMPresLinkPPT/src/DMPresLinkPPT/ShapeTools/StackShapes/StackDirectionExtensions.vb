Namespace DMPresLinkPPT.ShapeTools.StackShapes
    ''' <summary>
    ''' Extension methods on StackDirection, called as direction.IsHorizontal() or
    ''' direction.ToSortDirection().
    ''' </summary>
    Public Module StackDirectionExtensions
        <Runtime.CompilerServices.Extension()>
        Public Function IsHorizontal(direction As StackDirection) As Boolean
            ' Up and Down give False, as does any value outside the four named members, since only
            ' Left and Right are tested.
            Return direction = StackDirection.Left _
                OrElse direction = StackDirection.Right
        End Function

        <System.Runtime.CompilerServices.Extension()>
        Public Function ToSortDirection(direction As StackDirection) As SortDirection
            ' Each StackDirection maps to the SortDirection of the same name. An undefined value
            ' throws.
            Select Case direction
                Case StackDirection.Left : Return SortDirection.Left
                Case StackDirection.Right : Return SortDirection.Right
                Case StackDirection.Up : Return SortDirection.Up
                Case StackDirection.Down : Return SortDirection.Down
            End Select
            ' Reached only when no Case returned, such as an integer cast to StackDirection that
            ' names no member.
            Throw New ArgumentOutOfRangeException("shapes")
        End Function
    End Module
End Namespace
