' Presents a checklist of the distinct slide tag values found in a slide collection and lets the
' user pick one in a modal dialog. Choose fills the list through Initialize, then shows the window
' and returns True only when the dialog result is True. Initialize must run first, because it
' stores the slide collection that the change handler walks and sets gEvents, which the
' event-wired handler checks before acting. The change handler unchecks every item and then checks
' the selected one.
Imports System.Runtime.InteropServices
Imports DMVBLibB
Imports System.Net.Mime.MediaTypeNames
Imports DMInterfaces
Namespace DMPresLinkPPT
Public Class fPPTLayList

#Region " Global Variables "
    Private gEvents As Boolean
    Private gSlides As DMVBLibB.iCollection
    Private gShapes As DMVBLibB.iCollection
#End Region

    ''' <summary>
    ''' Items are added in slide order, one per distinct tag value; each first-seen value is stored
    ''' in tempTagArray at its slide's zero-based position and later slides are compared against it.
    ''' Example: slides tagged A, B, A give list items A and B.
    ''' </summary>
    Private Overloads Sub Initialize(ByVal vShapes As DMVBLibB.iCollection, ByVal vSlides As DMVBLibB.iCollection)

        gShapes = vShapes
        gSlides = vSlides
        Me.QAlstMain.Items.Clear()

        'DM0060, it is too slow to add all back, so use a temp tag array for now
        Dim tempTagArray() As Object
        ' Sized to the slide count so index i - 1 is valid for every slide from 1 to Count; an
        ' empty collection gives an upper bound of -1, a zero-length array, and the loop does not
        ' run.
        ReDim tempTagArray(gSlides.Count() - 1)

        For i = 1 To gSlides.Count()
            If Not tempTagArray.Contains(gSlides.Item(i).Tags(mPublicVariables.gSlideTagName)) Then
                tempTagArray.SetValue(gSlides.Item(i).Tags(mPublicVariables.gSlideTagName), i - 1)
                Me.QAlstMain.Items.Add(gSlides.Item(i).Tags(mPublicVariables.gSlideTagName))
                Me.QAlstMain.SetItemChecked(Me.QAlstMain.Items.Count() - 1, False)
            End If
        Next i

        ' The event-wired change handler exits while gEvents is False, so it is switched on only
        ' after the list is filled, and the direct call then sets the initial check state.
        gEvents = True
        QAlstMain_Change()

    End Sub

    Private Sub QAbtnCancel_Click()
        Me.Hide()
    End Sub

    Private Sub QAbtnOK_Click()
        Me.DialogResult = True
    End Sub

    Private Sub QAlstMain_Change(sender As Object, e As EventArgs)
        If Not gEvents Then Exit Sub
        QAlstMain_Change()
    End Sub

    Private Sub QAlstMain_Change()
        Static gRunOnce As Boolean

        ' gRunOnce is Static, so its value persists across calls, and a True value makes the call
        ' return at once.
        If gRunOnce = True Then Exit Sub

        Dim i As Integer
        Dim tempTagArray() As Object
        Dim LinkedSlideID As Integer

        'select only one item even if there are more then one items with the same name 

        ReDim tempTagArray(gSlides.Count() - 1)

        For i = 1 To gSlides.Count()
            If Not tempTagArray.Contains(gSlides.Item(i).Tags(mPublicVariables.gSlideTagName)) Then
                tempTagArray.SetValue(gSlides.Item(i).Tags(mPublicVariables.gSlideTagName), i - 1)
            Else
            End If

            ' Guarded because repeated tags leave fewer items than slides; since each item came
            ' from one slide, every item index is still reached and unchecked.
            If i - 1 < Me.QAlstMain.Items.Count Then Me.QAlstMain.SetItemCheckState(i - 1, CheckState.Unchecked)
        Next i
        ' SelectedIndex is -1 when nothing is selected, which leaves every item unchecked.
        If Me.QAlstMain.SelectedIndex >= 0 Then Me.QAlstMain.SetItemChecked(Me.QAlstMain.SelectedIndex, True)

        gRunOnce = True
        gEvents = True
        gRunOnce = False
    End Sub

    ''' <summary>
    ''' Returns True only when ShowDialog reports True, which QAbtnOK_Click sets; Cancel hides the
    ''' window instead.
    ''' </summary>
    Public Overloads Function Choose(ByVal vShapes As DMVBLibB.iCollection, ByVal vSlides As DMVBLibB.iCollection) As Boolean

        Choose = False

        Initialize(vShapes, vSlides)
        If Me.ShowDialog() = True Then
            Choose = True
            For Each objListViewItem In Me.QAlstMain.Items
                ' list is multi select - want to close only when first item is selected 
                If Me.QAlstMain.SelectedItems.Contains(objListViewItem) Then Exit For
            Next
        Else
        End If
    End Function


End Class
End Namespace
