Imports System.Threading
Imports System.Threading.Tasks
Imports DMPresLinkPPT.ShapeTools
Imports DMPresLinkPPT.TemplateManagers.TemplateFiles
Imports DMPresLinkPPT.VBAForms.InsertShapes
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models
Imports Microsoft.Office.Core
Imports Xunit
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Steps that fail or meet an unknown: a tombstone shift that cannot place the new one, a local
''' template file whose write time cannot be read, a linked image folder whose changes SharePoint
''' does not give.
''' </summary>
<Collection("PowerPoint")>
Public Class FailedStepTests
    Inherits ConnectedPowerPoint

    <Fact>
    Public Sub ATombstoneShiftThatCannotPlaceTheNewOneRegroupsTheGridsOwnTombstones()
        Dim slide = _presentation.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank)
        Dim first = slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 10, 10, 40, 40)
        Dim second = slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 110, 10, 40, 40)
        Dim third = slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 210, 10, 40, 40)
        Dim grid = slide.Shapes.Range(New Object() {first.Name, second.Name, third.Name}).Group()
        grid.Name = "Grid"
        Dim added = slide.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 110, 300, 40, 40)
        ' After a tombstone that is not in the grid: the new one has no place.
        Dim configuration As New TombstoneShifter.Operation.Configuration With {
            .InsertBeforeOrAfterSelectedTombstone = TombstoneShifter.Operation.Configuration.PlaceRelativeToSelectedTombstone.After,
            .SelectedTombstone = added}

        TombstoneShifter.Operation.SafeShiftTombstones(New List(Of PowerPoint.Shape) From {grid}, added, configuration)

        Dim regrouped = slide.Shapes("Grid")
        Assert.Equal({first.Id, second.Id, third.Id}, regrouped.GroupItems.Cast(Of PowerPoint.Shape).Select(Function(shape) shape.Id).OrderBy(Function(id) id))
        Assert.Equal({110.0F, 300.0F}, {added.Left, added.Top})
    End Sub

    <Fact>
    Public Sub ALocalTemplateFileWhoseWriteTimeCannotBeReadIsDownloadedFromTheServer()
        Dim file As New TemplateMetadataFile("C:\Templates\MetaData\Themes.xml", Nothing, True)

        Assert.True(file.ShouldDownloadFromServer(New Date(2026, 12, 1, 10, 5, 0)))
    End Sub

    <Fact>
    Public Sub AnImageFolderWhoseChangesSharePointDoesNotGiveIsRecordedAsFailed()
        Dim manager As New InsertShapesDownloadManager(Nothing, New NoDeltaClient(), Nothing, Nothing, Nothing)
        manager.ShowUpdateInsertShapesImagesPrompt = False

        Dim synced = manager.TrySyncFolderAsync(New SharePointLinkedFolderInformation("https://contoso.sharepoint.com/sites/a/Logos", "drive", "folder", "Logos")).GetAwaiter().GetResult()

        Assert.False(synced)
        Assert.True(manager.FoldersFailedDuringDownload.ContainsKey("Logos"))
        Assert.True(manager.ShowUpdateInsertShapesImagesPrompt)
    End Sub

    Private Class NoDeltaClient
        Implements ISharePointOnlineClient

        Public Function GetFileInfoAsync(driveId As String, itemId As String, Optional token As CancellationToken = Nothing) As Task(Of FileInfo) Implements ISharePointOnlineClient.GetFileInfoAsync
            Return Task.FromResult(Of FileInfo)(Nothing)
        End Function

        Public Function GetLatestVersionFileAsync(sharingUrl As String, Optional silent As Boolean = False, Optional token As CancellationToken = Nothing) As Task(Of LatestVersionFile) Implements ISharePointOnlineClient.GetLatestVersionFileAsync
            Return Task.FromResult(Of LatestVersionFile)(Nothing)
        End Function

        Public Function GetTemplateDirDeltaAsync(sharingUrl As String, Optional deltaToken As String = "", Optional extensionFilter As String = "", Optional token As CancellationToken = Nothing) As Task(Of TemplateDirDelta) Implements ISharePointOnlineClient.GetTemplateDirDeltaAsync
            Return Task.FromResult(Of TemplateDirDelta)(Nothing)
        End Function

        Public Function GetTemplateDirDeltaAsync(driveId As String, folderId As String, Optional deltaToken As String = "", Optional extensionFilter As String = "", Optional token As CancellationToken = Nothing) As Task(Of TemplateDirDelta) Implements ISharePointOnlineClient.GetTemplateDirDeltaAsync
            Return Task.FromResult(Of TemplateDirDelta)(Nothing)
        End Function
    End Class

End Class
