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
    Implements IDisposable

    Private ReadOnly _addin As New OfficeAddinClass()
    Private ReadOnly _ppt As New PowerPoint.Application()
    Private ReadOnly _presentation As PowerPoint.Presentation
    Private _custom As Array = New Object() {}

    Public Sub New()
        StandInSignIn.SignIn("jdoe", "123456")
        OfficeHost.Program.Register(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HookKeys.reg"))
        _presentation = _ppt.Presentations.Add()
        _addin.OnConnection(_ppt, ext_ConnectMode.ext_cm_Startup, _addin, _custom)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, _custom)
        StandInSignIn.SignOut()
    End Sub

    <Fact>
    Public Sub ManageNamesFiltersTheShapesByFirstAndLastNameAndOKRenamesTheSelectedOnes()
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

            form.QAcmbPrimary.SelectedItem = "Sales"
            form.QAcmbDetails.SelectedItem = "Total"
            Dim row = Assert.Single(form.QAlstMain.Items.Cast(Of System.Windows.Forms.ListViewItem))
            Assert.Equal({CStr(salesTotal.Id), "Sales Total"}, {row.Text, row.SubItems(1).Text})
            Assert.False(form.QAbtnEdit.Enabled)

            row.Selected = True
            Assert.True(form.QAbtnEdit.Enabled)
            form.RenameSelected("Sales Net")
            Assert.Equal("Sales Total", salesTotal.Name)

            form.QAbtnOK.PerformClick()
            Assert.Equal("Sales Net", salesTotal.Name)
            Assert.False(form.Cancelled)
        End Using
    End Sub
End Class
