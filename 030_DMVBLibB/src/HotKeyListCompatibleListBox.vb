' Sorts this list box's rows with a HotkeyComparer when the current sort property is "HotKey"; any
' other property falls through to the base sort.
Imports EvtaTra.UIControls.VBCompatibleControls

Public Class HotKeyListCompatibleListBox
    Inherits CompatibleListBox


#Region "Constants"

    Private Const HotKeyColumnPropertyName = "HotKey"

#End Region


#Region "Sorting"

    Protected Overrides Sub ApplySorting()
        If _currentSortingPropertyName = HotKeyColumnPropertyName Then
            ApplyHotKeySort()
        Else
            MyBase.ApplySorting()
        End If
    End Sub


    Private Sub ApplyHotKeySort()
        ' Setting CustomSort makes the view re-sort with the comparer; CType throws if the items
        ' source's default view is not a ListCollectionView.
        CType(System.Windows.Data.CollectionViewSource.GetDefaultView(Me.ItemsSource), System.Windows.Data.ListCollectionView).CustomSort = New HotkeyComparer(_currentSortingDirection)
    End Sub

#End Region

End Class
