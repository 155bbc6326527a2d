Imports Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT
Partial Public Class fManageNames

    ''' <summary>
    ''' Lists every shape of the presentation (its ID and name). A name's first name is its first
    ''' word and its last name the rest, as a name is made of the two joined by a space; the filters
    ''' offer the unique ones, blank showing all.
    ''' </summary>
    Public Sub Init(ByVal vPres As Presentation)
        Pres = vPres
        Cancelled = True
        gDirty = False
        Dim shapes As New List(Of Shape)
        For Each vSlide As Slide In Pres.Slides
            For Each vShape As Shape In vSlide.Shapes
                shapes.Add(vShape)
            Next
        Next
        Dim rows(shapes.Count - 1, 2) As Object
        gUniquePrimaries = New List(Of String) From {""}
        gUniqueDetails = New List(Of String) From {""}
        For i As Integer = 0 To shapes.Count - 1
            rows(i, 0) = CStr(shapes(i).Id)
            rows(i, 1) = shapes(i).Name
            rows(i, 2) = shapes(i)
            If Not gUniquePrimaries.Contains(FirstName(shapes(i).Name)) Then gUniquePrimaries.Add(FirstName(shapes(i).Name))
            If Not gUniqueDetails.Contains(LastName(shapes(i).Name)) Then gUniqueDetails.Add(LastName(shapes(i).Name))
        Next
        gLMVar = rows
        HndlEvents = False
        QAcmbPrimary.Items.Clear()
        QAcmbPrimary.Items.AddRange(CType(gUniquePrimaries, List(Of String)).ToArray())
        QAcmbDetails.Items.Clear()
        QAcmbDetails.Items.AddRange(CType(gUniqueDetails, List(Of String)).ToArray())
        HndlEvents = True
        LoadList()
    End Sub

    Private Shared Function FirstName(ByVal vName As String) As String
        Return Split(Trim(vName), " ", 2)(0)
    End Function

    Private Shared Function LastName(ByVal vName As String) As String
        Dim parts = Split(Trim(vName), " ", 2)
        Return If(parts.Length > 1, parts(1), "")
    End Function

    ''' <summary>
    ''' The shapes whose names pass both filters; each row's Tag is its shape.
    ''' </summary>
    Private Sub LoadList()
        Dim rows = DirectCast(gLMVar, Object(,))
        Dim kept As New List(Of Integer)
        For i As Integer = 0 To rows.GetUpperBound(0)
            If (QAcmbPrimary.Text = "" OrElse FirstName(CStr(rows(i, 1))) = QAcmbPrimary.Text) AndAlso
               (QAcmbDetails.Text = "" OrElse LastName(CStr(rows(i, 1))) = QAcmbDetails.Text) Then kept.Add(i)
        Next
        Dim data(kept.Count - 1, 1) As String
        For k As Integer = 0 To kept.Count - 1
            data(k, 0) = CStr(rows(kept(k), 0))
            data(k, 1) = CStr(rows(kept(k), 1))
        Next
        Dim items = GetListViewItems(data)
        For k As Integer = 0 To kept.Count - 1
            items(k).Tag = kept(k)
        Next
        QAlstMain.Items.Clear()
        QAlstMain.Items.AddRange(items)
        QAlstMain_Change()
    End Sub

    Private Sub QAcmbPrimary_Change(sender As Object, e As EventArgs)
        If HndlEvents Then LoadList()
    End Sub

    Private Sub QAcmbDetails_Change(sender As Object, e As EventArgs)
        If HndlEvents Then LoadList()
    End Sub

    Private Sub QAlstMain_Change()
        QAbtnEdit.Enabled = QAlstMain.SelectedItems.Count > 0
    End Sub

    ''' <summary>
    ''' Rename Shape(s): the name picked from the presentation's first and last names becomes the
    ''' selected shapes' new name, kept until OK.
    ''' </summary>
    Private Sub QAbtnEdit_Click(sender As Object, e As EventArgs)
        Dim pick As New fPPTPickTag(Me.Handle)
        pick.Pres = Pres
        Dim rows = DirectCast(gLMVar, Object(,))
        Dim primaries = CType(gUniquePrimaries, List(Of String)).Where(Function(p) p <> "").ToList()
        Dim details = primaries.Select(Function(p) Enumerable.Range(0, rows.GetLength(0)).Where(Function(i) FirstName(CStr(rows(i, 1))) = p).Select(Function(i) LastName(CStr(rows(i, 1)))).Distinct().ToList()).ToList()
        pick.Init(primaries, details, QAlstMain.SelectedItems(0).SubItems(1).Text)
        pick.ShowDialog()
        If Not pick.Cancelled Then RenameSelected(pick.QAtxtName.Text)
    End Sub

    Friend Sub RenameSelected(ByVal vName As String)
        If Trim(vName) = "" Then Exit Sub
        Dim rows = DirectCast(gLMVar, Object(,))
        For Each item As ListViewItem In QAlstMain.SelectedItems
            rows(CInt(item.Tag), 1) = Trim(vName)
            item.SubItems(1).Text = Trim(vName)
        Next
        gDirty = True
    End Sub

    ''' <summary>
    ''' OK gives the renamed shapes their new names; Cancel leaves them as they were.
    ''' </summary>
    Private Sub QAbtnOK_Click(sender As Object, e As EventArgs)
        If gDirty Then
            Dim rows = DirectCast(gLMVar, Object(,))
            For i As Integer = 0 To rows.GetUpperBound(0)
                If DirectCast(rows(i, 2), Shape).Name <> CStr(rows(i, 1)) Then DirectCast(rows(i, 2), Shape).Name = CStr(rows(i, 1))
            Next
        End If
        Cancelled = False
        Me.Close()
    End Sub

    Private Sub QAbtnCancel_Click(sender As Object, e As EventArgs)
        Cancelled = True
        Me.Close()
    End Sub
End Class
End Namespace
