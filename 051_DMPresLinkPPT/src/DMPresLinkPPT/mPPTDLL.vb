Imports BrataRex.UICommon
Imports DMInterfaces
Imports DMLinkLib
Imports DMPresLinkPPT.TemplateManagers
Imports EvtaTra.Utilities
Imports DMVBLibB
Imports GaldaTro
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml
Imports DMVBLibB.iScreen

Namespace DMPresLinkPPT
''' <summary>
''' mPPTDLL
''' </summary>
Partial Module mPPTDLL

    Private Const TabChr As Integer = 9
    Public Const gcXMLFileName = "ImgList.xml"
    Private Const gcXMLImgFile = "File"
    Private Const gcXMLImgTime = "Time"
    Private Const gcXMLImgImg = "Img"
    Private Const gcXMLImgFileName = "FileName"
    Private Const gcXMLImgTitle = "Title"
    Private Const gcVersion = "version"
    ''' <summary>
    ''' Changing this value makes every existing image index fail the version check, so all linked
    ''' images are regenerated.
    ''' </summary>
    Public Const CurrentImageXmlVersion As String = "2.0"

    Private Function ResolveFileVersion(vSrcLM As iSrcLM, lMySrcFile As iSrcFile, vForRefresh As Boolean, isSharePointOnlineLinkHealingEnabled As Boolean, Optional vSilent As Boolean = False) As (Cancelled As Boolean, Result As LinkHealing.LinkHealingResultType, UpdatedFileVersionItem As LinkHealing.FileVersionUpdates)
        Try

            ' DMS files are only resolved when SharePoint Online link healing is enabled.
            ' Otherwise the result is Skipped and not cancelled.
            If vSrcLM.IsDmsFile AndAlso Not isSharePointOnlineLinkHealingEnabled Then
                Return (False, LinkHealing.LinkHealingResultType.Skipped, Nothing)
            End If

            Dim locateSourceVersionResolver = oDMLinkLib.iPublic.CreateLocateSourceVersionResolver()
            Dim locateSourceVersion = locateSourceVersionResolver.ResolveFileVersion(vSrcLM,
                                                                                     lMySrcFile,
                                                                                     vForRefresh,
                                                                                     Sub() SetResolveVersion(False),
                                                                                     vSilent)
            Return (False, locateSourceVersion.Item1, locateSourceVersion.Item2)
        Catch ex As Exception
            Logger.LogError(ex)
            ' Any failure reports Cancelled with default values, so callers must test Cancelled
            ' before reading Result.
            Return (True, Nothing, Nothing)
        End Try
    End Function

    Private Sub UpdateLinkedShapeItemsWithProgressMeter(linkItems As iCollection,
                                                        adjustRanges As Object,
                                                        fromXL As Boolean,
                                                        ByRef rOKs As Integer,
                                                        ByRef rShowErrs As Boolean,
                                                        ByRef rCancelled As Boolean,
                                                        progressMeter As BelreVo.Utilities.OfficeProgressMeter.ICancelableProgressMeter,
                                                        Optional vSilent As Boolean = False)
        Try
            progressMeter.Start(dmPlainCaption(), "Refreshing Linked Items", False, HostApp.HWND, True)
            UpdateLinkedShapeItems(linkItems, adjustRanges, progressMeter, fromXL, rOKs, rShowErrs, rCancelled, vSilent)
        Finally
            ' Runs in Finally so the meter closes even when the update throws.
            progressMeter.Complete(False)
        End Try
    End Sub

    Private Sub LogLocateResultUpdate(locateResult As Integer)
        Logger.LogDebug("Update result: " & locateResult)
    End Sub

    ''' <summary>
    ''' Delete the new file template created by the add-in
    ''' </summary>
    ''' <summary>
    ''' The check an action makes before it starts: dmLocateNoPres when no presentation is open,
    ''' dmLocateNoSlide when vNeedSlide and the window shows no slide; 0 (dmLocateOK) when it may go on.
    ''' </summary>
    Public Function Begin(Optional vNeedSlide As Boolean = False) As Integer
        If HostApp Is Nothing OrElse HostApp.Presentations.Count = 0 Then Return oDMVBLib.iConst2.dmLocateNoPres
        If vNeedSlide Then
            Try
                If HostApp.ActiveWindow.View.Slide Is Nothing Then Return DMVBLibB.mConst.dmLocateNoSlide
            Catch ex As Exception
                Return DMVBLibB.mConst.dmLocateNoSlide
            End Try
        End If
        Return oDMVBLib.iConst2.dmLocateOK
    End Function

    Public Sub DeleteBelreVoNewFileTemplate()
        Try
            Dim templatePath As String = oDMPPTLib.iPres.MicrosoftTemplatesPath
            Dim oldTemplateFilename = DmFileBlankPot("")
            Dim oldTemplatePath = Path.Combine(templatePath, oldTemplateFilename)
            If System.IO.File.Exists(oldTemplatePath) Then
                System.IO.File.Delete(oldTemplatePath)
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Update the new file template created by the add-in
    ''' </summary>
    Public Sub SyncNewFileTemplate()
        Try
            Dim vBlankPPTFile = Template.BlankPOTFullName
            ' Without the default blank template, the user's copy is left as it is.
            If Not iFile.FileExists(vBlankPPTFile) Then Exit Sub
            Dim templatePath As String = oDMPPTLib.iPres.MicrosoftTemplatesPath
            ' Previous versions may have installed a macro-enabled POTM template.
            DeleteBlankPotx(templatePath)
            ' Update the user template with the default one.
            Dim oldTemplateFilename = DmFileBlankPot("")
            Dim oldTemplatePath = Path.Combine(templatePath, oldTemplateFilename)
            ' FileCopy overwrites an existing template. The macro-enabled copy has already been
            ' removed above.
            FileCopy(vBlankPPTFile, oldTemplatePath)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Sub DeleteBlankPotx(templatePath As String)
        Try
            ' Delete the macro-enabled template POTM (if it exists)
            Dim oldTemplateFilename = DmFileBlankPot("", True)
            Dim oldTemplatePath = Path.Combine(templatePath, oldTemplateFilename)
            If System.IO.File.Exists(oldTemplatePath) Then
                System.IO.File.Delete(oldTemplatePath)
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Public Sub GetSlideUpdateTags(vSlide As Slide, ByRef rSlideID As Integer,
                                  ByRef rSrcFileXML As String,
                                  Optional ByRef rSlideIndex As Integer = 0)
        ' Outputs are reset first. TryParse leaves 0 when a tag is missing or not numeric, and a
        ' missing SlideSourceFile tag reads as "".
        rSlideID = 0 : rSrcFileXML = ""

        Integer.TryParse(vSlide.Tags("SlideIDOfSource"), rSlideID)
        rSrcFileXML = vSlide.Tags("SlideSourceFile")
        Integer.TryParse(vSlide.Tags("SlideIndexOfSource"), rSlideIndex)
    End Sub

    Private Sub RunCheckForTemplateUpdates(localActionId As TemplateManager.UpdateTemplatesActionId,
                                           Optional isCalledOnStartup As Boolean = False,
                                           Optional ByRef rCheckForTemplateUpdatesWasCancelled As Boolean = False)

        ' PPTRalroMex - START
        Try
            ' When an earlier check was already cancelled, no further update check runs.
            If IsTemplateUpdateNeeded() AndAlso Not rCheckForTemplateUpdatesWasCancelled Then
                ' A VB lambda cannot capture a ByRef parameter, so the flag goes through this
                ' local and is written back after the task completes.
                Dim checkWasCancelled As Boolean = rCheckForTemplateUpdatesWasCancelled
                ' Blocks the calling thread until UpdateTemplates finishes, so the cancel flag is
                ' final when it is copied back below. Exceptions inside the task are logged there
                ' and never reach this caller.
                Task.Run(Sub()
                             Try
                                 TemplateManager.Instance.UpdateTemplates(localActionId,
                                                                          False,
                                                                          isCalledOnStartup,
                                                                          checkWasCancelled)
                             Catch ex As Exception
                                 Logger.LogError(ex)
                             End Try
                         End Sub).GetAwaiter().GetResult()
                rCheckForTemplateUpdatesWasCancelled = checkWasCancelled
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        ' PPTRalroMex - STOP

    End Sub

    ''' <summary>
    ''' Makes sure the active template's settings are read: with vCheckForUpdates, the server's
    ''' templates are checked for updates first (vIsCalledOnStartup as the add-in starts); the
    ''' template is read again when none is loaded or another one is active.
    ''' </summary>
    Public Sub EnsureTemplateLoaded(vIsCalledOnStartup As Boolean, vCheckForUpdates As Boolean)
        If vCheckForUpdates Then RunCheckForTemplateUpdates(TemplateManager.UpdateTemplatesActionId.LoadActiveTemplate, vIsCalledOnStartup)
        Dim activeName As String = mPL.ActiveTemplateName()
        If Template Is Nothing OrElse Not Template.Loaded OrElse Template.Name <> activeName Then
            Template = New cTemplate With {.Name = activeName}
            Template.LoadSettingsXML()
        End If
    End Sub

    ''' <summary>
    ''' Whether the days between checks (DaysBWChecks, none when unset) have passed since the
    ''' server's templates were last checked (LastUpdate); True when they never were.
    ''' </summary>
    Public Function IsTimeForUpdate() As Boolean
        Dim lastCheck As String = mPL.LastUpdate()
        If String.IsNullOrEmpty(lastCheck) Then Return True
        Dim days As Integer = 0
        Try
            days = mPL.DaysBWChecks()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        Return Not oDMVBLib.iDate2.DMDateTimeBMoreRecent(oDMVBLib.iDate2.MakeDMDateTime(Now.AddDays(-days)), lastCheck)
    End Function

    ''' <summary>
    ''' Adds a link item for each text link of the shape (its "DMTextLinks" tag, the landmarks'
    ''' XML) to rLinkItems; with vSelectedOnly, only those whose text is selected. True when the
    ''' shape holds text links.
    ''' </summary>
    Public Function AppendTextLinkItemsOfShape(vShape As Shape, rLinkItems As iCollection, vSelectedOnly As Boolean) As Boolean
        Dim links As String = vShape.Tags("DMTextLinks")
        If String.IsNullOrEmpty(links) Then Return False
        Dim srcLMs As New iSrcLMs
        srcLMs.LoadXML(links)
        For Each srcLM As iSrcLM In srcLMs
            Dim linkItem As New cLinkItem
            linkItem.InitTextLink(vShape, srcLM)
            If Not vSelectedOnly OrElse linkItem.IsSelected() Then rLinkItems.Add(linkItem)
        Next
        Return True
    End Function

    Public Sub ApplyStandardTemplateBulletByName(vBulletShapeName As String)
        On Error GoTo ApplyStandardTemplateBulletByNameExit

        Dim rNewTextbox As Shape = Nothing
        Dim rErrNote As String = Nothing

        If GetSelectedShape(rNewTextbox, rErrNote) Then
            ApplyStandardTemplateBulletShape(rNewTextbox, vBulletShapeName, rErrNote)
            ' An empty note after applying means success. Any note is shown to the user, otherwise
            ' the error is logged.
            If rErrNote = "" Then Exit Sub
        End If

        If rErrNote <> "" Then
            DMMsgBox("ApplyStandardTemplateBulletByName", rErrNote, MsgBoxStyle.Exclamation, dmPlainCaption)
        Else
            Logger.LogError(Err.Description)
        End If
        Exit Sub

ApplyStandardTemplateBulletByNameExit:

        If rErrNote <> "" Then
            DMMsgBox("ApplyStandardTemplateBulletByName", rErrNote, MsgBoxStyle.Exclamation, dmPlainCaption)
        Else
            Logger.LogError(Err.Description)
        End If
    End Sub

    Public Sub ApplyBullet2(ByRef rBullet As BulletFormat, ByRef rText As TextRange)
        On Error GoTo ApplyBullet2Exit

        ' Empty text or a range without bullet formatting is left unchanged.
        If rText.Text = "" OrElse rText.ParagraphFormat.Bullet Is Nothing Then Exit Sub

        Dim rBulletFormat As BulletFormat = rText.ParagraphFormat.Bullet
        ' The text font name is captured before any bullet change so it can be restored
        ' afterwards.
        Dim vTextRangeFontName As String = rText.Font.Name
        ' The type is set first, because the style, start value and character that follow depend
        ' on it.
        If rBulletFormat.Type <> rBullet.Type Then rBulletFormat.Type = rBullet.Type

        If rBullet.Type <> PpBulletType.ppBulletNone Then
            If rBullet.Type = PpBulletType.ppBulletNumbered Then
                rBulletFormat.Style = rBullet.Style
                ' A start value of 0 leaves the existing start value in place.
                If rBullet.StartValue <> 0 Then rBulletFormat.StartValue = rBullet.StartValue
            Else
                If rBulletFormat.Character <> rBullet.Character Then rBulletFormat.Character = rBullet.Character
            End If

            CopyBulletFont(rBulletFormat.Font, rBullet.Font)
        End If

        ' Relative size is copied even when the bullet type is none.
        rBulletFormat.RelativeSize = rBullet.RelativeSize

        ' A bullet's font may change when the size of the bullet is changed.
        ' Reset the textrange's font to fix it.
        rText.Font.Name = vTextRangeFontName

        Exit Sub

ApplyBullet2Exit:

        Logger.LogError(Err.Description)
    End Sub

    ''' <summary>
    ''' Purge old image files and deletes the directory (if empty)
    ''' </summary>
    Public Sub PurgeOldImages(vPicsPaths As Object, vValidPicPaths As List(Of String), vImagesPath As String)
        Try

            ' Entries are names relative to vImagesPath, and they are combined with it before
            ' deletion. A name kept in vValidPicPaths must match exactly.
            For Each vPicPath As Object In vPicsPaths
                ' Don't delete file if it's a valid link
                If vValidPicPaths.Contains(CStr(vPicPath)) Then
                    Continue For
                End If
                ' Usually we don't delete '.xml' files.
                If Path.GetExtension(CStr(vPicPath)) = ".xml" Then
                    Continue For
                End If
                ' Don't delete '.json' files either.
                If Path.GetExtension(CStr(vPicPath)) = ".json" Then
                    Continue For
                End If

                ' A file that cannot be deleted is skipped so the loop goes on.
                Try
                    File.Delete(Path.Combine(vImagesPath, CStr(vPicPath)))
                Catch
                End Try
            Next

        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Function ShouldRegenerateImageXml(vImgPath As String,
                                              vDmDateTime As String,
                                              vXmlFull As String,
                                              vPrevItemList As List(Of String)) As Boolean
        ' PPTRalroMex - START
        ' Get the previous PPT change/sync time
        Dim xmlDmDateTime As String = GetDmDateTimeFromXmlFile(vXmlFull)

        ' OrElse stops at the first True, so the order matters. PurgeOldImageTypes deletes the
        ' image folder's contents, and it only runs when the path is valid, the index exists and
        ' has a stored time. An empty stored time always forces regeneration.
        Return xmlDmDateTime = "" OrElse
            Not DMVBLibB.iFile.PathIsValid(vImgPath, True) OrElse
            Not iFile.FileExists(vXmlFull) OrElse
            PurgeOldImageTypes(vPrevItemList, vImgPath) OrElse
            IsWrongImageXmlVersion(vXmlFull) OrElse
            oDMVBLib.iDate2.DMDateTimeBMoreRecent(xmlDmDateTime, vDmDateTime) OrElse
            FilesAreMissing(vImgPath, vPrevItemList)
        ' PPTRalroMex - END
    End Function

    Private Function IsWrongImageXmlVersion(vXmlFilepath As String) As Boolean
        Try
            ' The shared XML reader is cleared before each load, as MakeBackupImage also does.
            oDMVBLib.iXML.ClearAll()
            ' Make sure that the image xml file has the correct version.
            Dim topNode = oDMVBLib.iXML.GetTopXMLNode(vXmlFilepath)
            ' An index with no top node is not treated as the wrong version. That test alone then
            ' does not force a refresh.
            If topNode Is Nothing Then Return False

            ' Any version attribute other than CurrentImageXmlVersion counts as wrong, including a
            ' missing one.
            Return oDMVBLib.iXML.GAttr(gcVersion, topNode) <> CurrentImageXmlVersion
        Catch ex As Exception
            Logger.LogError(ex)
            ' PPTRalroMex - Don't rethrow in this case.
            ' In unlikely error cases at this point, just assume the version value is bogus, so we should refresh the linked images.
            Return True
        End Try
    End Function

    Private Function PurgeOldImageTypes(vFileNames As List(Of String), vParentDirPath As String) As Boolean
        Try
            ' Bad input only logs and returns False, so on its own it never triggers regeneration.
            If vFileNames Is Nothing OrElse String.IsNullOrWhiteSpace(vParentDirPath) Then
                Logger.LogError("Parameters passed are invalid")
                Return False
            End If

            For Each vFileName As String In vFileNames
                Dim currentExtension As String = Path.GetExtension(vFileName).ToLower
                ' Slide images must be .png or .bmp and shape images .emf. The extension test
                ' ignores case, but the prefix test does not. For example, "Img_Slide_3.jpg" wipes
                ' the folder, while "notes.txt" is ignored.
                If (vFileName.StartsWith("Img_Slide_") AndAlso currentExtension <> ".png" AndAlso currentExtension <> ".bmp") OrElse
                   (vFileName.StartsWith("Img_Shape_") AndAlso currentExtension <> ".emf") Then
                    ' Clears files and subfolders but keeps the folder itself. Returning True
                    ' forces the caller to regenerate.
                    DeleteFilesFromFolder(vParentDirPath)
                    Return True
                End If
            Next

            Return False
        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try
    End Function

    Private Sub DeleteFilesFromFolder(vFolderPath As String)
        If Directory.Exists(vFolderPath) Then
            DeleteAllFilesWithinDirectory(vFolderPath)
            ' Files go first, then each subfolder recursively. A failure on one item is swallowed
            ' so the rest are still removed.
            DeleteAllFoldersWithinDirectory(vFolderPath)
        End If
    End Sub


    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub DeleteAllFilesWithinDirectory(vFolderPath As String)
        Try
            Dim filePaths As String() = Directory.GetFiles(vFolderPath)
            For Each filePath As String In filePaths
                Try
                    File.Delete(filePath)
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub DeleteAllFoldersWithinDirectory(vFolderPath As String)
        Try
            Dim directoryPaths As String() = Directory.GetDirectories(vFolderPath)
            For Each directoryPath As String In directoryPaths
                Try
                    Directory.Delete(directoryPath, True)
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    Private Function ConvertExtensionToShapeFormat(vPath As String) As PpShapeFormat
        ' PPTRalroMex - Start Change
        Select Case Right(vPath, 4).ToLower
            Case ".gif" : Return PpShapeFormat.ppShapeFormatGIF
            Case ".jpg" : Return PpShapeFormat.ppShapeFormatJPG
            Case ".png" : Return PpShapeFormat.ppShapeFormatPNG
            Case ".bmp" : Return PpShapeFormat.ppShapeFormatBMP
            Case ".wmf" : Return PpShapeFormat.ppShapeFormatWMF
            Case ".emf" : Return PpShapeFormat.ppShapeFormatEMF
            Case Else : Return PpShapeFormat.ppShapeFormatEMF
        End Select
        ' PPTRalroMex - End Change
    End Function

    Private Sub MakeBackupImage(vSlide As Slide, vBackupImagePath As String)
        Try
            ' Right(".bmp", 3) gives the filter name "bmp". The slide is exported at 125 by 85.
            vSlide.Export(vBackupImagePath, Right(".bmp", 3), 125, 85)

            oDMVBLib.iXML.ClearAll()

            Dim vXMLfile = IO.Path.Combine(IO.Path.GetDirectoryName(vBackupImagePath), gcXMLFileName)

            ' With no readable index beside the image, only the image is written.
            If oDMVBLib.iXML.GetTopXMLNode(vXMLfile) Is Nothing Then
                Exit Sub
            End If

            Dim imgNodes = oDMVBLib.iXML.gNodes(gcXMLImgImg)
            Dim imageName = IO.Path.GetFileNameWithoutExtension(vBackupImagePath)
            For Each ImgNode In imgNodes
                Dim nodeFileName = IO.Path.GetFileNameWithoutExtension(oDMVBLib.iXML.GAttr(gcXMLImgFileName, ImgNode))
                ' Matching ignores the extension, so an entry recorded as "Img_Slide_2.png" is
                ' renamed to "Img_Slide_2.bmp" when that backup is made.
                If imageName = nodeFileName Then
                    oDMVBLib.iXML.Attr(gcXMLImgFileName, IO.Path.GetFileName(vBackupImagePath))
                    Exit For
                End If
            Next

            ' The index is written back even when no entry matched.
            oDMVBLib.iXML.Dump(vXMLfile)

        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Public Function GetImageFolderFilePath(xmlFilePath As String) As String
        Dim filePath = String.Empty

        Try
            Dim doc = XDocument.Load(xmlFilePath)
            ' Takes the first FilePath element anywhere in the document. A missing file or element
            ' yields an empty string and is logged at debug level only.
            Dim element = doc.Descendants("FilePath").FirstOrDefault

            If element IsNot Nothing Then
                filePath = element.Value
            End If
        Catch ex As Exception
            Logger.LogDebug($"Couldn't read the FilePath element from the file path: {xmlFilePath}. Exception: {ex}")
        End Try

        Return filePath
    End Function

    ''' <summary>
    ''' Checks to see if a slide is appended.
    ''' </summary>
    ''' <param name="vSlide">A Slide Object to be checked.</param>
    ''' <returns>True if the slide is appended, False otherwise.</returns>
    ''' <remarks></remarks>
    Public Function IsSlideLinked(vSlide As Slide) As Boolean
        ' -------FOR DEVELOPERS-------
        ' Use iSlide instead of this function.
        ' ----------------------------

        If vSlide Is Nothing Then
            Return False
        End If

        ' Any non-empty source-file tag counts as linked.
        If vSlide.Tags("SlideSourceFile") <> "" Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Checks to see if a shape is highlighted.
    ''' </summary>
    ''' <param name="vShape">A Shape Object to be checked.</param>
    ''' <returns>True if the shape is highlighted, False otherwise.</returns>
    ''' <remarks></remarks>
    Public Function IsHighlightedShape(vShape As Shape) As Boolean
        ' -------FOR DEVELOPERS-------
        ' Use iSlide instead of this function.
        ' ----------------------------

        If vShape Is Nothing Then
            Return False
        End If

        ' Any non-empty highlight tag counts as highlighted.
        If vShape.Tags("SlideHighlight") <> "" Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Class ImageXmlRegenerator
        Implements IImageXmlRegenerator
        Public Function GetSlideNamesAndRemakeXml(openedPres As Presentation,
                                                  ProgressMax As Integer,
                                                  ByRef ProgressBar As ProgressBar,
                                                  XMLFull As String,
                                                  PresDMDateTime As String) As Dictionary(Of String, String) Implements IImageXmlRegenerator.GetSlideNamesAndRemakeXml
            ' Exposes the module function through the interface so callers can depend on
            ' IImageXmlRegenerator.
            Return mPPTDLL.GetSlideNamesAndRemakeXml(openedPres, ProgressMax, ProgressBar, XMLFull, PresDMDateTime)
        End Function
    End Class

    Public Class RegenerateImageXmlChecker
        Implements IRegenerateImageXmlChecker
        Public Function ShouldRegenerateImageXml(imgPath As String, dmDateTime As String, xmlFull As String, prevItemList As List(Of String)) As Boolean Implements IRegenerateImageXmlChecker.ShouldRegenerateImageXml
            ' Exposes the module check through the interface, with the same argument order.
            Return mPPTDLL.ShouldRegenerateImageXml(imgPath, dmDateTime, xmlFull, prevItemList)
        End Function
    End Class

    Private ReadOnly Property StandardContentPresentationsNames() As List(Of String)
        Get
            Try
                ' The Static list is built on first access and reused for the rest of the process.
                ' If building it throws, an empty list is returned and the build is retried on the
                ' next call.
                Static rList As List(Of String)
                If rList Is Nothing Then
                    ' Create a List of all standard content presentation names.
                    rList = New List(Of String)({dmFileStandardShapesPOT(), dmFileStandardSlidesPOT(), dmFileStandardColorsPOT()})
                End If
                Return rList
            Catch ex As Exception
                Logger.LogError(ex)
                Return New List(Of String)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Closes the standard content presentations (standard shapes, slides and colours) that are
    ''' open without a window, as the add-in opens them.
    ''' </summary>
    Public Sub CloseHiddenStandardContentPresentations()
        For i As Integer = HostApp.Presentations.Count To 1 Step -1
            Try
                Dim pres As Presentation = HostApp.Presentations.Item(i)
                If pres.Windows.Count = 0 AndAlso DoesNameBeginWithStandardContentName(pres.FullName) Then pres.Close()
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        Next
    End Sub

    Private Function DoesNameBeginWithStandardContentName(vFullPresentationName As String) As Boolean
        Dim vPresentationName As String = Path.GetFileName(vFullPresentationName)

        For Each vStandardContentName As String In StandardContentPresentationsNames
            ' Only the file name is tested, as a case-insensitive prefix, so longer names that
            ' begin with a standard name also match.
            If DirectCast(vPresentationName, String).StartsWith(vStandardContentName, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Structure used to hold required values to autofit the Table of Content slide
    ''' </summary>
    Public Structure TOCAttribs
        Dim Layout As String
        Dim TOCPosition As Integer
        Dim IncludePageNumbers As Boolean
        Dim AppendixKeyWords As String
        Dim PageNumbersInTOC As Boolean
        Dim PageNumOffset As Integer
        Dim ListAllPages As Boolean
        Dim DoAppendix As Boolean
        Dim BodyHeight As Integer
        Dim NumSections As Integer
        Dim NumAppendices As Integer
        Dim EnforceNumbersOnSectionTabs As Boolean
        Dim EnforceRomanNumerals As Boolean
        Dim EnforceArabicNumerals As Boolean
        Dim BodyHeightNeeded As Double
        Dim AppendixHeightNeeded As Double
        Dim MaxHeightPerPage As Integer
        Dim Buffer As Integer
        Dim MultiPage As Boolean
    End Structure

    ''' <summary>
    ''' Empties the clipboard after a copy and paste, so copied shapes are not left on it.
    ''' </summary>
    Public Sub ClearoutClipboard()
        Try
            Clipboard.Clear()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The folder of the active template that holds the Insert Shapes categories.
    ''' </summary>
    Public Function FolderCategories() As String
        Return Path.Combine(mDOM.Template.FolderPath, mConst.dmFolderCategories)
    End Function

    ''' <summary>
    ''' The category folders' names, as the Insert Shapes form lists them.
    ''' </summary>
    Public Function InsShapeCategories() As Collection
        Return If(DMVBLibB.iFile.DirFolders(FolderCategories()), New Collection)
    End Function

    ''' <summary>
    ''' The shown name of the category (top-level node) the node lies in; empty for no node.
    ''' </summary>
    Public Function ActiveCategory(vNode As TreeNode) As String
        If vNode Is Nothing Then Return ""
        While vNode.Parent IsNot Nothing
            vNode = vNode.Parent
        End While
        Return vNode.Text
    End Function

    ''' <summary>
    ''' The standard categories are shown with the standard suffix; other names are shown as they are.
    ''' </summary>
    Public Function FriendlyFolderName(vFolderName As String) As String
        If String.Equals(vFolderName, mConst.dmStandardShapes, StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(vFolderName, mConst.dmStandardSlides, StringComparison.OrdinalIgnoreCase) Then Return vFolderName & mConst.dmStdSuffix
        Return vFolderName
    End Function

    Public Function UnfriendlyFolderName(vFriendlyName As String) As String
        If vFriendlyName IsNot Nothing AndAlso vFriendlyName.EndsWith(mConst.dmStdSuffix, StringComparison.OrdinalIgnoreCase) Then Return vFriendlyName.Substring(0, vFriendlyName.Length - mConst.dmStdSuffix.Length)
        Return vFriendlyName
    End Function

    ''' <summary>
    ''' The categories the program fills itself, which take no files from the user.
    ''' </summary>
    Public Function IsSpecialCategory(vFolderName As String) As Boolean
        Return {mConst.dmStandardShapes, mConst.dmStandardSlides, mConst.dmAll, mConst.dmOpenFiles}.Contains(vFolderName, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A category linked to an image folder holds the folder's ImageFilePath.xml.
    ''' </summary>
    Public Function IsCategoryImageFolderType(vCategory As String) As Boolean
        Return File.Exists(Path.Combine(FolderCategories(), UnfriendlyFolderName(vCategory), "ImageFilePath.xml"))
    End Function
End Module
End Namespace
