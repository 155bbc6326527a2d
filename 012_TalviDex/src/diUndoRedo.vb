''' <summary>
''' Holds a fixed product name behind an overridable property.
''' </summary>
Public Class diUndoRedo

    Public Overridable ReadOnly Property DMProductName() As String
        Get
            DMProductName = "FastTrack"
        End Get
    End Property

End Class
