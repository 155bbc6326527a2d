' A single-shape picker view model that also holds the tombstone shift Configuration. The
' before/after choice from the UI is written straight into it.
Imports System.Windows
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT.ShapeTools.TombstoneShifter
Public Class TombstoneShifterConfiguratorViewModel
    Inherits SingleShapePickerViewModel

    Public Sub New(selectionModel As PowerPointSelectionModel, Optional showUndoWarningMessage As Boolean = False)
        MyBase.New(selectionModel, "Tombstone", "Select where you would like to place the shape.", False, showUndoWarningMessage)
    End Sub

    ''' <summary>
    ''' Defaults to inserting before the selected tombstone. The close handler in Operation returns
    ''' this same object.
    ''' </summary>
    Private _Configuration As New [Operation].Configuration With {.InsertBeforeOrAfterSelectedTombstone = [Operation].Configuration.PlaceRelativeToSelectedTombstone.Before}

    Public ReadOnly Property Configuration As [Operation].Configuration
        Get
            Return _Configuration
        End Get
    End Property

    Public Property InsertBeforeOrAfterSelectedTombstone As [Operation].Configuration.PlaceRelativeToSelectedTombstone
        Get
            Return Me.Configuration.InsertBeforeOrAfterSelectedTombstone
        End Get
        Set(value As [Operation].Configuration.PlaceRelativeToSelectedTombstone)
            ' Setting the same value again raises no change notification.
            If Me.Configuration.InsertBeforeOrAfterSelectedTombstone = value Then Return
            Configuration.InsertBeforeOrAfterSelectedTombstone = value

            OnPropertyChanged("InsertBeforeOrAfterSelectedTombstone")
        End Set
    End Property
End Class
End Namespace
