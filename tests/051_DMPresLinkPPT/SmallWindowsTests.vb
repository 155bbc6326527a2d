Imports System.IO
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports DMPresLinkPPT
Imports Extensibility
Imports Microsoft.Office.Core
Imports Xunit
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The Shapes in Presentation window (fManageNames, RalroMexPowerPoint.ManageNames; WinForms) on a
''' presentation of the stand-in PowerPoint, with the add-in connected as Office connects it.
''' </summary>
<Collection("PowerPoint")>
Public Class SmallWindowsTests
    Inherits ConnectedPowerPoint

    <Fact>
    Public Sub ManageNamesFiltersTheShapesByFirstAndLastNameAndOKRenamesTheSelectedOnes()
        ' Three shapes lie on two slides, and Init lists all of them across both slides.
        Dim first = _presentation.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank)
        Dim second = _presentation.Slides.Add(2, PowerPoint.PpSlideLayout.ppLayoutBlank)
        Dim salesTotal = first.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 0, 0, 10, 10)
        salesTotal.Name = "Sales Total"
        first.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 0, 0, 10, 10).Name = "Sales Growth"
        second.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 0, 0, 10, 10).Name = "Costs Total"

        Using form As New fManageNames()
            form.Init(_presentation)
            form.Show()
            Assert.Equal(3, form.QAlstMain.Items.Count)

            ' Choosing Sales as first name and Total as last name leaves only the shape named with
            ' both. Its row shows the shape's ID and, in the second column, its name.
            form.QAcmbPrimary.SelectedItem = "Sales"
            form.QAcmbDetails.SelectedItem = "Total"
            Dim row = Assert.Single(form.QAlstMain.Items.Cast(Of System.Windows.Forms.ListViewItem))
            Assert.Equal({CStr(salesTotal.Id), "Sales Total"}, {row.Text, row.SubItems(1).Text})
            Assert.False(form.QAbtnEdit.Enabled)

            ' Edit is enabled only once a row is selected.
            row.Selected = True
            Assert.True(form.QAbtnEdit.Enabled)
            ' RenameSelected only records the new name, so the shape keeps its old name until OK
            ' applies the change. After OK, Cancelled is False.
            form.RenameSelected("Sales Net")
            Assert.Equal("Sales Total", salesTotal.Name)

            form.QAbtnOK.PerformClick()
            Assert.Equal("Sales Net", salesTotal.Name)
            Assert.False(form.Cancelled)
        End Using
    End Sub
End Class
