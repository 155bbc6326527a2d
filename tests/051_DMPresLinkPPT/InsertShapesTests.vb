Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models
Imports DMPresLinkPPT
Imports DMPresLinkPPT.VBAForms.InsertShapes
Imports Extensibility
Imports Microsoft.Office.Core
Imports Xunit
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' The Insert Shapes window's library (RalroMexPowerPoint.InsertShapes): a category folder of shape
''' presentations under the template's Categories, the shapes it lists, searched and sorted, their
''' images, and the chosen one placed in the active slide, through the code the window calls, with
''' the add-in connected to the stand-in PowerPoint as Office connects it.
''' </summary>
<Collection("PowerPoint")>
Public Class InsertShapesTests

    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test has its own PowerPoint application
    ''' and presentation.
    ''' </summary>
    Private ReadOnly _ppt As New PowerPoint.Application()
    Private _presentation As PowerPoint.Presentation
    ''' <summary>
    ''' The GUID keeps this test's folder apart from any others under the shared Categories folder,
    ''' and WithLibrary deletes it once the body has run.
    ''' </summary>
    Private ReadOnly _category As String = "Arrows " & Guid.NewGuid().ToString("N")

    ''' <summary>
    ''' Connects the add-in and writes the library, then runs body, on an MTA thread (as
    ''' ApplyMasterTests: the add-in's main-thread executor is left to the Office thread of
    ''' LinkingEngineTests).
    ''' </summary>
    Private Sub WithLibrary(body As Action(Of String))
        Dim failure As Exception = Nothing
        Dim worker As New Threading.Thread(
            Sub()
                Dim addin As New OfficeAddinClass()
                Dim custom As Array = New Object() {}
                Dim categoryFolder As String = Nothing
                Try
                    StandInSignIn.SignIn("jdoe", "123456")
                    OfficeHost.Program.Register(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HookKeys.reg"))
                    ' The presentation is added before OnConnection, so the add-in connects to a
                    ' PowerPoint that already has one open presentation.
                    _presentation = _ppt.Presentations.Add()
                    addin.OnConnection(_ppt, ext_ConnectMode.ext_cm_Startup, addin, custom)
                    Try
                        ' The template is loaded first, and the category folder is then placed
                        ' under the Categories folder that FolderCategories returns.
                        mPPTDLL.EnsureTemplateLoaded(False, False)
                        categoryFolder = Path.Combine(mPPTDLL.FolderCategories(), _category)
                        body(WriteLibrary(categoryFolder))
                    Finally
                        addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, custom)
                        StandInSignIn.SignOut()
                        If categoryFolder IsNot Nothing AndAlso Directory.Exists(categoryFolder) Then Directory.Delete(categoryFolder, True)
                    End Try
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub)
        ' The body runs on an MTA thread, which the test class summary gives the reason for.
        worker.SetApartmentState(Threading.ApartmentState.MTA)
        worker.Start()
        ' Join waits for the worker to finish, so failure holds its final value by the time it is
        ' checked.
        worker.Join()
        If failure IsNot Nothing Then Throw New Exception("The Insert Shapes step failed", failure)
    End Sub

    ''' <summary>
    ''' A category folder holding one shape presentation: two slides, three named shapes.
    ''' </summary>
    Private Function WriteLibrary(categoryFolder As String) As String
        ' CreateDirectory does nothing if the folder already exists.
        Directory.CreateDirectory(categoryFolder)
        Dim library = _ppt.Presentations.Add()
        Dim first = library.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank)
        ' The shape names are chosen for the search and sort tests: the two arrows differ in case
        ' and in where "arrow" appears, and Chevron does not match at all.
        first.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 10, 20, 100, 50).Name = "Right arrow"
        first.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 200, 20, 60, 40).Name = "Chevron"
        library.Slides.Add(2, PowerPoint.PpSlideLayout.ppLayoutBlank).Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, 30, 40, 80, 30).Name = "left Arrow"
        Dim libraryPath = Path.Combine(categoryFolder, "Arrows.pptx")
        ' SaveCopyAs writes the file but leaves the in-memory presentation unsaved, and it is then
        ' closed without keeping it open.
        library.SaveCopyAs(libraryPath)
        library.Close()
        _presentation.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank)
        Return libraryPath
    End Function

    <Fact>
    Public Sub TheCategoryListsTheShapesOfItsPresentationsAndTheChosenOneIsPlacedInTheActiveSlide()
        WithLibrary(
            Sub(libraryPath)
                Assert.Contains(_category, mPPTDLL.InsShapeCategories().Cast(Of String))
                Dim shapes = mPPTDLL.CategoryShapes(_category).Cast(Of GraphicsInfo).ToList()

                ' The shapes are listed in file order: slide 1's shapes by z-order, then slide
                ' 2's.
                Assert.Equal({"Right arrow", "Chevron", "left Arrow"}, shapes.Select(Function(s) s.Title))
                Assert.All(shapes, Sub(s) Assert.Equal(libraryPath, s.FilePath))
                ' The insert goes to the active presentation, so the target has to be active.
                Assert.Same(_presentation, _ppt.ActivePresentation)

                mPPTDLL.InsertGraphicInActiveSlide(shapes(1))

                Dim slideShapes = _presentation.Slides(1).Shapes
                Assert.Equal(1, slideShapes.Count)
                Assert.Equal({200.0F, 20.0F, 60.0F, 40.0F}, {slideShapes(1).Left, slideShapes(1).Top, slideShapes(1).Width, slideShapes(1).Height})
            End Sub)
    End Sub

    <Fact>
    Public Sub SearchKeepsTheShapesWhoseNameHoldsTheTextInAnyCaseAndSortOrdersThemByName()
        WithLibrary(
            Sub(libraryPath)
                Dim shapes = mPPTDLL.CategoryShapes(_category)

                ' The search text is padded and upper-case, yet the test expects it to match
                ' "Right arrow" and "left Arrow" and to leave out "Chevron".
                Dim found = mPPTDLL.FilterGraphicsByTitle(shapes, " ARROW ").Cast(Of GraphicsInfo).Select(Function(s) s.Title)
                Dim sorted = mPPTDLL.SortGraphicsByTitle(shapes).Cast(Of GraphicsInfo).Select(Function(s) s.Title)

                Assert.Equal({"Right arrow", "left Arrow"}, found)
                ' An empty search text keeps all three shapes.
                Assert.Equal(3, mPPTDLL.FilterGraphicsByTitle(shapes, "").Count)
                ' The expected order ignores case: an ordinal comparison would put "Right arrow"
                ' before "left Arrow" because "R" sorts before "l".
                Assert.Equal({"Chevron", "left Arrow", "Right arrow"}, sorted)
            End Sub)
    End Sub

    <Fact>
    Public Sub AShapesImageIsWrittenWhereItsImageBoxReadsIt()
        WithLibrary(
            Sub(libraryPath)
                ' Last() is "left Arrow", the only shape on the second library slide, which is 80
                ' by 30 points.
                Dim shape = mPPTDLL.CategoryShapes(_category).Cast(Of cShapeInfo).Last()

                mPPTDLL.MakeShapeThumb(shape.GetShape(), shape.ImageFolderPath)

                Assert.True(File.Exists(shape.FullPath), shape.FullPath)
                ' Thumbnails go under the template's image root, in Shapes and then the category
                ' name.
                Assert.StartsWith(Path.Combine(mDOM.Template.ImagesRootPath, "Shapes", _category), shape.FullPath)
                Using image As New Drawing.Bitmap(shape.FullPath)
                    ' The 80-point-wide shape is expected to give an image 80 pixels wide.
                    Assert.Equal(80, image.Width)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub AnImageFolderWhoseChangesSharePointDoesNotGiveIsRecordedAsFailed()
        ' The manager gets only the client. NoDeltaClient answers every request with Nothing, and
        ' every other argument is Nothing.
        Dim manager As New InsertShapesDownloadManager(Nothing, New NoDeltaClient(), Nothing, Nothing, Nothing)
        manager.ShowUpdateInsertShapesImagesPrompt = False

        ' GetAwaiter().GetResult() blocks until the task completes and rethrows the task's own
        ' exception instead of an AggregateException.
        Dim synced = manager.TrySyncFolderAsync(New SharePointLinkedFolderInformation("https://contoso.sharepoint.com/sites/a/Logos", "drive", "folder", "Logos")).GetAwaiter().GetResult()

        Assert.False(synced)
        ' The failure is stored under the folder's display name, which is the last constructor
        ' argument, "Logos".
        Assert.True(manager.FoldersFailedDuringDownload.ContainsKey("Logos"))
        Assert.True(manager.ShowUpdateInsertShapesImagesPrompt)
    End Sub

    ''' <summary>
    ''' A SharePoint client that answers every call, including both delta overloads, with Nothing,
    ''' so no folder change is ever returned.
    ''' </summary>
    Private Class NoDeltaClient
        Implements ISharePointOnlineClient

        Public Function GetFileInfoAsync(driveId As String, itemId As String, Optional token As CancellationToken = Nothing) As Task(Of Models.FileInfo) Implements ISharePointOnlineClient.GetFileInfoAsync
            Return Task.FromResult(Of Models.FileInfo)(Nothing)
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
