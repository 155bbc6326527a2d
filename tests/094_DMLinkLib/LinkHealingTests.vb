Imports System.IO
Imports System.Threading.Tasks
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models
Imports BelreVo.Office.Productivity.Core.Interfaces.SharePointOnline
Imports DMLinkLib.LinkHealing
Imports DMVBLibB
Imports Xunit

''' <summary>
''' Healing a link whose source moved on to a newer version, as the presentation and document
''' add-ins ask the link library (iLinkLibPublic.CreateLocateSourceVersionResolver).
''' </summary>
Public Class LinkHealingTests

    Private Shared Function Resolve(srcLm As iSrcLM, srcFile As iSrcFile) As (LinkHealingResultType, FileVersionUpdates)
        ' The resolver comes from the public factory and is always called with True, an empty
        ' callback and silent:=True. It returns the result type and the version updates, which may
        ' be Nothing.
        Return New iLinkLibPublic().CreateLocateSourceVersionResolver().ResolveFileVersion(srcLm, srcFile, True, Sub() Return, silent:=True)
    End Function

    <Fact>
    Public Sub ASharePointSourceNeedsSignInSoSilentHealingGoesOnWithoutSharePoint()
        ' The FileUID is an https SharePoint address. Healing silently, without signing in, gives
        ' ContinueWithoutSharePointLinkHealing and no updates.
        Dim srcLm As New iSrcLM With {.FileUID = "https://contoso.sharepoint.com/:x:/s/decks/Model_v1.xlsx", .FileName = "Model_v1.xlsx"}

        Dim result = Resolve(srcLm, New iSrcFile)

        Assert.Equal(LinkHealingResultType.ContinueWithoutSharePointLinkHealing, result.Item1)
        Assert.Null(result.Item2)
    End Sub

    <Fact>
    Public Sub ADmsIdThatIsNoAddressReportsTheDmsAsNotAvailable()
        ' The FileUID is a plain name, not an address. The result is ContinueOperation, with 46 as
        ' the updates' ErrorLocateResult.
        Dim srcLm As New iSrcLM With {.FileUID = "Model_v1", .FileName = "Model_v1.xlsx"}

        Dim result = Resolve(srcLm, New iSrcFile)

        Assert.Equal(LinkHealingResultType.ContinueOperation, result.Item1)
        Assert.Equal(46, result.Item2.ErrorLocateResult)
    End Sub

    <Fact>
    Public Sub AnAlternativeFileChosenBeforeIsTakenWithoutAsking()
        ' The source file already carries an alternative name, which the resolver gives back as
        ' the selected version for a link to Model_v1.xlsx.
        Dim srcFile As New iSrcFile With {.AltFileName = "Model_v3.xlsx"}

        Dim result = Resolve(New iSrcLM With {.FileName = "Model_v1.xlsx"}, srcFile)

        Assert.Equal("Model_v3.xlsx", result.Item2.SelectedVersionFileName)
    End Sub
End Class

''' <summary>
''' The resolver's rules for what the user answers when a newer version is found.
''' </summary>
Public Class VersionPromptTests
    Implements ILinkHealer, ILatestVersionFilePrompt, ISharePointCancelledAuthenticationHandler, ISharePointOnlineSettings

    ''' <summary>
    ''' These are the values the next prompt returns; Resolve sets them before each call.
    ''' </summary>
    Private _answer As LatestVersionFilePromptValues
    ''' <summary>
    ''' This counts the prompts shown. A new instance per test makes it start at 0.
    ''' </summary>
    Private _asked As Integer

    Private Function GetLatestVersionFileAsync(srcLm As iSrcLM, Optional silent As Boolean = False) As Task(Of LatestVersionFile) Implements ILinkHealer.GetLatestVersionFileAsync
        ' Model_v2.xlsx is always reported as the latest, with v1 and v2 as the files that match.
        Return Task.FromResult(New LatestVersionFile("Model_v2.xlsx", {"Model_v1.xlsx", "Model_v2.xlsx"}))
    End Function

    Private Function ShowLatestVersionFilePrompt(path As String, originalFilename As String, latestVersionFile As LatestVersionFile, Optional forUpdate As Boolean = True) As LatestVersionFilePromptValues Implements ILatestVersionFilePrompt.ShowLatestVersionFilePrompt
        _asked += 1
        Return _answer
    End Function

    Private Function HandleCancelledAuthentication() As SharePointAuthenticationCancelledLinkHealingResultType Implements ISharePointCancelledAuthenticationHandler.HandleCancelledAuthentication
        Return SharePointAuthenticationCancelledLinkHealingResultType.Cancel
    End Function

    ''' <summary>
    ''' Both the failed-authentication prompt and SharePoint Online report enabled; the setters keep
    ''' nothing.
    ''' </summary>
    Private Function IsFailedSharePointAuthenticationLinkHealingPromptEnabled() As Boolean Implements ISharePointOnlineSettings.IsFailedSharePointAuthenticationLinkHealingPromptEnabled
        Return True
    End Function

    Private Sub SetDisableFailedSharePointAuthenticationPromptUntil(value As Date) Implements ISharePointOnlineSettings.SetDisableFailedSharePointAuthenticationPromptUntil
    End Sub

    Private Function IsBelreVoSharePointOnlineEnabled() As Boolean Implements ISharePointOnlineSettings.IsBelreVoSharePointOnlineEnabled
        Return True
    End Function

    Private Sub SetBelreVoSharePointOnlineEnabled(value As Boolean) Implements ISharePointOnlineSettings.SetBelreVoSharePointOnlineEnabled
    End Sub

    Private Function Resolve(srcLm As iSrcLM, srcFile As iSrcFile, answer As LatestVersionFilePromptValues, Optional silent As Boolean = False) As (LinkHealingResultType, FileVersionUpdates)
        _answer = answer
        ' This instance fills all four roles of the resolver: healer, prompt,
        ' cancelled-authentication handler and settings.
        Return New LocateSourceVersionResolver(Me, Me, Me, Me).ResolveFileVersion(srcLm, srcFile, True, Sub() Return, silent)
    End Function

    <Fact>
    Public Sub TheNewerVersionChosenForAllLinksOfTheFileIsRemembered()
        Dim srcFile As New iSrcFile

        ' The answer picks Model_v2.xlsx. The resolver returns it and stores it as
        ' srcFile.AltFileName, which later resolves take without asking, and exactly one prompt is
        ' shown.
        Dim result = Resolve(New iSrcLM With {.FileName = "Model_v1.xlsx"}, srcFile, New LatestVersionFilePromptValues("Model_v2.xlsx", False, True, False))

        Assert.Equal("Model_v2.xlsx", result.Item2.SelectedVersionFileName)
        Assert.Equal("Model_v2.xlsx", srcFile.AltFileName)
        Assert.Equal(1, _asked)
    End Sub

    <Fact>
    Public Sub KeepingTheLinkedVersionOrCancellingChangesNothing()
        Dim srcFile As New iSrcFile
        ' Answering with the file already linked gives no updates and sets DontPromptAltFileName
        ' on the source file.
        Dim kept = Resolve(New iSrcLM With {.FileName = "Model_v1.xlsx"}, srcFile, New LatestVersionFilePromptValues("Model_v1.xlsx", False, True, False))
        Assert.Null(kept.Item2)
        Assert.True(srcFile.DontPromptAltFileName)

        ' An answer with no file name and the last flag set gives CancelOperation.
        Dim cancelled = Resolve(New iSrcLM With {.FileName = "Model_v1.xlsx"}, New iSrcFile, New LatestVersionFilePromptValues(Nothing, False, False, True))
        Assert.Equal(LinkHealingResultType.CancelOperation, cancelled.Item1)
    End Sub

    <Fact>
    Public Sub TheLatestVersionIsNotAskedAboutWhenSilentOrAlreadyLinked()
        ' Neither call prompts: the first is silent, and the second links Model_v2.xlsx, which is
        ' already the latest. The Nothing answers are never read.
        Resolve(New iSrcLM With {.FileName = "Model_v1.xlsx"}, New iSrcFile, Nothing, silent:=True)
        Resolve(New iSrcLM With {.FileName = "Model_v2.xlsx"}, New iSrcFile, Nothing)
        Assert.Equal(0, _asked)
    End Sub

    ''' <summary>The prompt's view is WPF (it does not run here): its compiled XAML names what it binds.</summary>
    <Fact>
    Public Sub ThePromptsButtonsListAndChoicesAreBoundToItsModelWhoseUpdateClosesItToUseTheSelectedFile()
        Dim view As String
        ' The assembly's "DMLinkLib_NET.g.resources" holds the compiled XAML, keyed by lowercase
        ' path.
        Using reader As New Resources.ResourceReader(GetType(PromptLatestVersionViewModel).Assembly.GetManifestResourceStream("DMLinkLib_NET.g.resources"))
            ' Single throws unless exactly one entry has this key.
            Dim baml = reader.Cast(Of DictionaryEntry)().Single(Function(entry) CStr(entry.Key) = "linkhealing/promptlatestversionview.baml")
            ' The BAML is read as UTF-8 text so the binding names it stores can be found with
            ' Contains.
            view = New StreamReader(CType(baml.Value, Stream), Text.Encoding.UTF8).ReadToEnd()
        End Using
        For Each member In {"UpdateCommand", "RetainCommand", "CancelCommand", "FilesMatchingBasename", "SelectedFileName", "IsRepeatUserAnswerChecked", "IsDontPromptAgainChecked"}
            ' GetProperty without flags finds only public properties, so each bound name must be
            ' public on the model and also appear in the view.
            Assert.NotNull(GetType(PromptLatestVersionViewModel).GetProperty(member))
            Assert.Contains(member, view)
        Next

        Dim closed As Boolean
        ' The last argument is the close callback; it records in closed that the view was asked to
        ' close.
        Dim model As New PromptLatestVersionViewModel("C:\Models", "Model_v1.xlsx", New LatestVersionFile("Model_v3.xlsx", {"Model_v2.xlsx", "Model_v3.xlsx"}), True, Sub() closed = True)
        model.SelectedFileName = "Model_v2.xlsx"
        model.UpdateCommand.Execute(Nothing)
        ' With Model_v2.xlsx chosen, UpdateCommand both runs the close callback and sets DoUpdate.
        Assert.True(closed AndAlso model.DoUpdate)
    End Sub
End Class
