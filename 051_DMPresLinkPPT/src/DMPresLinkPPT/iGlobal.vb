' Exposes the add-in's PowerPoint commands to ribbon buttons and other COM callers. Nearly every
' public method is one entry point: it checks the current selection, Excel or template state,
' shows a message box when the input is unusable, and then hands the work to a shape tool,
' settings dialog, logo updater, slide insert service or link helper. Most methods catch and log
' their own errors so the host never sees an exception; the slide insert methods,
' GetSelectedShapes, GetPresLinkInfoForShape and ReadPresLinkFileBytes log and then rethrow. The
' constructors set _colorSetting and _shapeUtils, and the Test properties, when set, replace the
' live selection queries. Several tools chain prompts whose callbacks nest, so the real work runs
' only in the innermost callback once every choice has been made.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports System.Runtime.InteropServices
Imports DMPresLinkPPT.ShapeTools
Imports DMPresLinkPPT.ShapeTools.ShapeToolsUtilities
Imports DMPresLinkPPT.ShapeTools.TombstoneShifter.Operation
Imports DMPresLinkPPT.ShapeTools.ShiftShapes.Operation
Imports DMPresLinkPPT.Configuration
Imports BelreVo.Utilities.Atlas
Imports BelreVo.Utilities.Office
Imports DMInterfaces
Imports DMInterfaces.Pitchbook
Imports DMInterfaces.Pitchly
Imports DMPresLinkPPT.Logos
Imports DMPPTLib
Imports EvtaTra
Imports DMUtilities
Imports DMVBLibB
Imports DMVBLibB.iScreen
Imports BelreVo.Office.Productivity.Core.Properties
Imports ShapeRange = Microsoft.Office.Interop.PowerPoint.ShapeRange
Imports RelayCommand = DMUtilities.RelayCommand

Namespace DMPresLinkPPT
<ComVisible(True)>
<ProgId("DMPresLinkPPT_NET.iGlobal")>
<ClassInterface(ClassInterfaceType.AutoDual)>
<Guid("a7843c8a-9437-4e25-8bcf-ce26a55b14ad")>
Partial Public Class iGlobal
    Implements DMInterfaces.Pitchbook.IDMPreslinkPptPitchbookiGlobal


    ' ---------------------------------------------------------
    ' test scripting support (member variables)
    Private _colorSetting As IColorSettings = Nothing

    ''' <summary>
    ''' Seam for tests: when an implementation is passed to the constructor, ToggleBlackFontsSetting
    ''' reads and writes through it instead of through mPL.
    ''' </summary>
    Public Interface IColorSettings
        Function BlackFonts() As Boolean
        Sub SetBlackFonts(value As Boolean)
    End Interface

#Region "Test Properties for TryGet"
    ''' <summary>
    ''' When this holds a range, TryGetSelectedShapeRange returns it instead of asking PowerPoint.
    ''' This lets GetSelectedShapesToSwap run without a live window; setting it back to Nothing
    ''' restores the live query.
    ''' </summary>
    Friend Property TestTryGetSelectedShapeRange As ShapeRange
    Friend Function TryGetSelectedShapeRange() As ShapeRange
        ' Only a non-Nothing test value takes priority; in normal use this property is never set,
        ' so the call goes to SafePPTCalls.
        If TestTryGetSelectedShapeRange IsNot Nothing Then
            Return TestTryGetSelectedShapeRange
        Else
            Return SafePPTCalls.TryGetSelectedShapeRange
        End If
    End Function

    ''' <summary>
    ''' Same override as above, but for the child selection that GetSelectedShapesToSwap reads when
    ''' the user has selected a single group.
    ''' </summary>
    Friend Property TestTryGetSelectedChildShapeRange As ShapeRange
    Friend Function TryGetSelectedChildShapeRange() As ShapeRange
        If TestTryGetSelectedChildShapeRange IsNot Nothing Then
            Return TestTryGetSelectedChildShapeRange
        Else
            Return SafePPTCalls.TryGetSelectedChildShapeRange
        End If
    End Function
#End Region

#Region "Constructors"

    ' test scripting constructor
    Public Sub New()
        ' _shapeUtils is ReadOnly, so only a constructor can set it; this default gives
        ' FindShapeForShapeRef a real resolver.
        _shapeUtils = New ShapeRefUtils()
    End Sub

    ' test scripting constructor
    Public Sub New(testColor As IColorSettings)
        ' Only the color source is replaced; shape lookup still uses the real ShapeRefUtils.
        _colorSetting = testColor
        _shapeUtils = New ShapeRefUtils()
    End Sub

    ''' <summary>
    ''' Lets code inside the assembly inject its own shape resolver; _colorSetting stays Nothing, so
    ''' black-font toggling goes through mPL.
    ''' </summary>
    Friend Sub New(shapeUtils As IShapeUtils)
        _shapeUtils = shapeUtils
    End Sub

    ''' <summary>
    ''' The add-in's one iGlobal (mStart.NewGlobal), for callers that hold PowerPoint's DM handler
    ''' (this iGlobal: DMCoiCom's GetDMCoiHandler answers it) and ask it for the global as they ask
    ''' a product's iPublic (the task pane's DMCOMOffice, OiRemote's CoiHandlerHelper).
    ''' </summary>
    Public Function NewGlobal() As iGlobal
        ' Does not return Me: the result is whatever mStart.NewGlobal yields, so this instance's
        ' injected _colorSetting and _shapeUtils do not carry over.
        Return mStart.NewGlobal()
    End Function

#End Region

    ' ---------------------------------------------------------
    ' standard Ribbon callbacks [called from customUI.xml file]
    '
    ' Menu and control state methods: LicenseCheck, GetCtlState, DMMenuState, ApplyBulletTemplate, SelectLinksForDbUpdate
    '
    Public Function LicenseCheck() As Boolean Implements DMInterfaces.Pitchbook.IDMPreslinkPptPitchbookiGlobal.LicenseCheck
        ' Returns True on every call; no state is consulted.
        Dim licenseCheckResult As Boolean = True
        Return licenseCheckResult
    End Function
    Public Sub DMMenuState() Implements DMInterfaces.Pitchbook.IDMPreslinkPptPitchbookiGlobal.DMMenuState

    End Sub

    ''' <summary>
    ''' Creates a new MenuBuilder on each call, so this class keeps no menu state between ribbon
    ''' refreshes. A failure is only logged, and the menu stays as the last successful build left
    ''' it.
    ''' </summary>
    Public Overridable Sub UpdateSmartComponentDynamicMenu() Implements DMInterfaces.Pitchbook.IDMPreslinkPptPitchbookiGlobal.UpdateSmartComponentDynamicMenu
        Try
            Dim builder As New SmartComponent.MenuBuilder()
            builder.UpdateSmartComponentDynamicMenu()
        Catch ex As Exception
            Utilities.Logger.LogError("UpdateSmartComponentDynamicMenu failed: User may see outdated, empty or default list of SmartComponents", ex)
        End Try
    End Sub

    ''' <summary>
    ''' vTag is passed unchanged to a RightClick helper that receives this iGlobal and the host
    ''' application, so it can call back into this object.
    ''' </summary>
    Public Overridable Sub ReplaceSmartComponent(vTag As String) Implements IDMPreslinkPptPitchbookiGlobal.ReplaceSmartComponent
        Try
            Dim rightClick As New SmartComponent.RightClick(Me, mDOM.HostApp)
            rightClick.ReplaceSmartComponent(vTag)
        Catch ex As Exception
            Utilities.Logger.LogError("SelectSmartComponentRightClick failed: User may not see smart component selections", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Update Slide Assistant feature (rename to shorter name in Ribbon)
    ''' </summary>
    Public Overridable Sub UpdateSlideAssistantDynamicMenu() Implements DMInterfaces.Pitchbook.IDMPreslinkPptPitchbookiGlobal.UpdateSlideAssistantDynamicMenu
        ' Uses the same pattern as the smart component menu, with its own builder, so a failure in
        ' one menu does not affect the other.
        Try
            Dim builder As New SmartComponent.MenuBuilder()
            builder.UpdateSlideAssistantDynamicMenu()
        Catch ex As Exception
            Utilities.Logger.LogError("UpdateSlideAssistantMenu failed: User may see outdated, empty or default list of Slide Assistant menu items", ex)
        End Try
    End Sub

    ' ---------------------------------------------------------
    ' custom click actions [BUTTONS called from customUI.xml file]
    '
    ' Called by external button: "DMPresLinkPPT_NET.iGlobal.ImportGroupFromXLAsPicture"
    Public Sub ImportGroupFromXLAsPicture() Implements IDMPreslinkPptPitchbookiGlobal.ImportGroupFromXLAsPicture
        ' The steps must run in order: Excel must be running, the test import must report
        ' dmLocateOK, and only then is QuickGrab run. Any other result code is shown to the user
        ' as an Excel-source test result, and nothing is imported.
        Try
            If Not mDOM.ExcelIsRunning() Then Exit Sub

            Dim myResult As Integer = mXLA.TestImportGroupFromXLAsPicture()

            If (myResult) <> mDOM.oDMVBLib.iConst2.dmLocateOK Then
                mPL.MsgTestResult(myResult, mDOM.oDMVBLib.iConst2.dmSrcAppTypeXL)
                Exit Sub
            End If
            ' The last argument sends the grabbed content to dmDestDMShape; the other arguments
            ' are left at their empty or False settings.
            QuickGrab(False, "", False, False, DMVBLibB.iVBLibConst2.dmDestDMShape)
        Catch ex As System.Exception
            Utilities.Logger.LogError("ImportGroupFromXLAsPicture failed.", ex)
        End Try
    End Sub

    ' Called by external button: "DMPresLinkPPT_NET.iGlobal.PickupFormats"
    Public Sub PickupFormats() Implements IDMPreslinkPptPitchbookiGlobal.PickupFormats
        ' Every error jumps to Proc_Err, which releases Excel and then resumes at Proc_Exit, so
        ' ReleaseOpenXL runs on every exit path, including the early exit after a failed Begin.
        On Error GoTo Proc_Err

        Dim myLinkItem As cLinkItem, myResult As Integer

        ' Begin reports failure as a positive code, which LocateResultMsg turns into text with a
        ' period added; zero or a negative value lets the pickup continue.
        myResult = mPPTDLL.Begin
        If myResult > 0 Then
            DMMsgBox("", mPL.LocateResultMsg(myResult) & ".", , dmPlainCaption)
            GoTo Proc_Exit
        End If

        ' When no link item comes back, nothing is picked up, but the code still falls through to
        ' Proc_Exit and releases Excel.
        myLinkItem = InitSelLinkItem(False, False, False, True)
        If Not myLinkItem Is Nothing Then
            mDOM.oDMPPTLib.iPPTShape.TryPickUp(myLinkItem.Shape)
        End If

Proc_Exit:
        mXLA.ReleaseOpenXL()
        Exit Sub

Proc_Err:
        mXLA.ReleaseOpenXL()
        Resume Proc_Exit

    End Sub

    ' Called by external button: "DMPresLinkPPT_NET.iGlobal.ApplyBulletTemplate"
    Public Sub ApplyBulletTemplate(vShapeName As String) Implements IDMPreslinkPptPitchbookiGlobal.ApplyBulletTemplate
        ' Errors here are only logged with Err.Description; the user gets no message, and the
        ' handler returns straight away.
        On Error GoTo Proc_Err

        mPPTDLL.ApplyStandardTemplateBulletByName(vShapeName)

        Exit Sub

Proc_Err:
        Utilities.Logger.LogError(Err.Description)
        Exit Sub
    End Sub

#Region "Ribbon Settings Update"
    ' This button doesn't do much here, just call general settings form
    ' Called by external button: "DMPresLinkPPT_NET.iGlobal.OpenPreslinkColorSettings"
    Public Sub OpenPreslinkColorSettings() Implements IDMPreslinkPptPitchbookiGlobal.OpenPreslinkColorSettings
        ' Passing True makes the settings form open on its color settings; EditSettings relies on
        ' the False default instead.
        OpenAndLoadSettings(True)
    End Sub

    ' Called by external button: "DMPresLinkPPT_NET.iGlobal.EditSettings"
    Public Sub EditSettings() Implements IDMPreslinkPptPitchbookiGlobal.EditSettings
        OpenAndLoadSettings()
    End Sub

    ''' <summary>
    ''' Open Settings dialog on the General tab and refresh the standard template if saved changed.
    ''' </summary>
    Private Sub OpenAndLoadSettings(Optional shouldOpenColorSettings As Boolean = False)
        ' The flow is: make sure the standard slides and shapes template files are not open with
        ' unsaved edits, remember the active template name, show the form, and then reload or
        ' switch templates depending on whether the name changed.
        On Error GoTo Proc_Err

        Dim f As New fPPTSettings

        ' Both template files must pass the close check. AndAlso stops at the first failure, so
        ' when the slides file is open and unsaved, the shapes file is neither checked nor closed.
        ' When mDOM.Template is Nothing, the check is skipped and the form opens anyway.
        If mDOM.Template IsNot Nothing AndAlso _
            Not (TryCloseSavedPresentation(dmFileStandardSlidesPOT(mDOM.Template.FolderPath))   _
                AndAlso TryCloseSavedPresentation(dmFileStandardShapesPOT(mDOM.Template.FolderPath))) _
                Then
            GoTo Proc_Exit
        End If

        ' The name is captured before the form opens so that a template switch made inside the
        ' form can be detected afterwards.
        Dim currentTemplate As String = mPL.ActiveTemplateName()
        f.Init(shouldOpenColorSettings)
        f.Show()

        ' Cancelled is read before Unload(f), while the form still exists.
        Dim cancelled As Boolean = f.Cancelled
        Unload(f)
        ' With the same name and OK, settings XML is reloaded and the new-file template is synced
        ' if configured. With the same name and Cancel, nothing happens. With a different name,
        ' LoadActiveTemplate runs whether or not the form was cancelled.
        If mPL.ActiveTemplateName = currentTemplate Then
            ' when template doesn't switched with settings changes.
            If Not cancelled Then
                ' take developer change standard tempalte them reload it and sync up PreFormated Text.
                mDOM.Template?.LoadSettingsXML()

                ' The new-file sync depends on the SyncNewPPTFile setting, so turning that setting
                ' off skips it even when the user saved changes.
                If SettingTools.SyncNewPPTFile Then
                    mPPTDLL.SyncNewFileTemplate()
                End If
            End If

        Else
            ' when template switched with settings changes.
            Dim wasPersonalSyncCancelled As Boolean = False
            ' The three flags start as False and are passed to LoadActiveTemplate; nothing in this
            ' method reads them afterwards.
            Dim wasFirmSyncCancelled As Boolean = False
            Dim wasNewFileSyncCancelled As Boolean = False
            mPPTDLL.LoadActiveTemplate(wasPersonalSyncCancelled, wasFirmSyncCancelled, wasNewFileSyncCancelled)
        End If

Proc_Exit:
        ' The dialog path has no early Excel work here, but ReleaseOpenXL still runs on both the
        ' normal and the error path, as it does in PickupFormats.
        mXLA.ReleaseOpenXL()
        Exit Sub

Proc_Err:
        Utilities.Logger.LogError(Err.Description)
        ' Err is cleared before Resume so the logged error is not left pending for the next caller
        ' that inspects Err.
        Err.Clear()
        Resume Proc_Exit
    End Sub
#End Region


#Region "Color Settings"
    ' Conversion method to allow testing of the class.  This class contains calls to Ribbon controls
    ' which are grayed out and cause trapped errors during testing.  So, no testing of this method; only the 
    ' test scripting object's toggle method is being used.
    ' Called by external button: "DMPresLinkPPT_NET.iGlobal.ToggleBlackFontsSetting"
    Public Sub ToggleBlackFontsSetting() Implements IDMPreslinkPptPitchbookiGlobal.ToggleBlackFontsSetting
        ' The source is chosen per call: the test object if one was supplied at construction,
        ' otherwise mPL. The current value is read and its negation written, so True becomes False
        ' and the reverse.
        Try
            If _colorSetting Is Nothing Then
                mPL.SetBlackFonts(Not mPL.BlackFonts())
            Else
                _colorSetting.SetBlackFonts(Not _colorSetting.BlackFonts())
            End If
        Catch
            ' A Catch with no variable still fills the Err object in Visual Basic, so
            ' Err.Description gives the caught exception's message.
            Utilities.Logger.LogError(Err.Description)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' No return type is declared, so the Boolean comes back as Object and is converted again
    ''' inside the AndAlso test in OpenAndLoadSettings.
    ''' </summary>
    Private Function TryCloseSavedPresentation(ByVal presPath As String)
        Dim pres As Presentation
        ' Nothing means the file is not open, so the function returns True with nothing to close.
        pres = iPres.OpenedPres(presPath)

        ' if the file is not open skip, else save the change if any and close the presentation.
        If Not pres Is Nothing Then
            ' The user is blocked only when the presentation can be automated and has unsaved
            ' changes. If CanAutomateDocument returns False, the Saved check is skipped and the
            ' code goes straight to Close.
            If SafePPTCalls.CanAutomateDocument(pres) AndAlso pres.Saved <> MsoTriState.msoTrue Then
                DMMsgBox("", "Please save and close '" & presPath & "' before using this feature.", vbExclamation, dmPlainCaption)
                Return False
            End If
            ' An open file with no unsaved changes is closed without asking the user.
            pres.Close()
        End If
        Return True
    End Function

    Public Overridable Sub ImportCSV(csv As String) Implements IDMPreslinkPptPitchbookiGlobal.ImportCSV
        Try
            ' The CSV text is passed on unchanged; any failure is logged, and the user is not
            ' told.
            Global.DMPresLinkPPT.PitchFlair.PitchFlairCsvHelper.UpdateFromCsv(csv)
        Catch ex As Exception
            Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Overridable Function GetLinkedSlideInfo(vSlide As Object) As Object
        ' Builds a new wrapper on every call; nothing is cached on this object.
        Return New LinkedSlideInfo(vSlide)
    End Function

    ''' <summary>
    ''' The DMTextLinks tag decides the branch. A non-empty tag is parsed as XML, and each source
    ''' landmark becomes a text-link item. An empty tag yields exactly one shape-link item. The List
    ''' is returned typed as Object for COM callers.
    ''' </summary>
    Public Function GetLinkedItems(vShape As Microsoft.Office.Interop.PowerPoint.Shape) As Object Implements DMInterfaces.Pitchbook.IDMPreslinkPptPitchbookiGlobal.GetLinkedItems
        Dim links As String = vShape.Tags("DMTextLinks")
        Dim items As New List(Of BelreVo.Utilities.Office.PowerPoint.Interfaces.IPowerPointLinkedItem)()
        If Not String.IsNullOrEmpty(links) Then
            Dim rosettaLinks As New iSrcLMs()
            rosettaLinks.LoadXML(links)
            ' Each element is cast with DirectCast; an element that is not an iSrcLM throws
            ' InvalidCastException, which is not caught in this method.
            For Each rosettaLink In rosettaLinks
                Dim linkItem As New cLinkItem()
                linkItem.InitTextLink(vShape, DirectCast(rosettaLink, iSrcLM))
                items.Add(linkItem)
            Next
        Else
            Dim linkItem As New cLinkItem()
            linkItem.InitShapeLink(vShape)
            ' Load is called only for the shape-link item; text-link items are returned just as
            ' InitTextLink left them.
            linkItem.Load()
            items.Add(linkItem)
        End If
        Return items
    End Function

    Public Sub GetShapesAndSwapTopAndLeftPositions() Implements IDMPreslinkPptPitchbookiGlobal.GetShapesAndSwapTopAndLeftPositions
        GetShapesAndSwapByAction(ShapeTools.SwapShapes.Models.SwapAction.TopAndLeftPosition)
    End Sub

    Public Sub GetShapesAndSwapCenterPositions() Implements IDMPreslinkPptPitchbookiGlobal.GetShapesAndSwapCenterPositions
        GetShapesAndSwapByAction(ShapeTools.SwapShapes.Models.SwapAction.CenterPosition)
    End Sub

    Public Sub GetShapesAndSwapPositionAndSize() Implements IDMPreslinkPptPitchbookiGlobal.GetShapesAndSwapPositionAndSize
        GetShapesAndSwapByAction(ShapeTools.SwapShapes.Models.SwapAction.PositionAndSize)
    End Sub

    ''' <summary>
    ''' GetSelectedShapesToSwap can return Nothing, and that value is passed to SwapByAction
    ''' unchanged, so handling an unusable selection is left to the swapper.
    ''' </summary>
    Public Sub GetShapesAndSwapByAction(action As ShapeTools.SwapShapes.Models.SwapAction)
        Dim selectedShapes = GetSelectedShapesToSwap()

        ShapeTools.SwapShapes.ShapesSwapper.SwapByAction(action, selectedShapes)
    End Sub

    ''' <summary>
    ''' A selection is accepted in two cases only: exactly two top-level shapes, or exactly one
    ''' group with exactly two of its children selected. For example, three loose shapes, or a group
    ''' with one child selected, both return Nothing.
    ''' </summary>
    Friend Function GetSelectedShapesToSwap() As ShapeRange
        Dim selectedShapeRange = TryGetSelectedShapeRange()
        If selectedShapeRange IsNot Nothing Then
            If selectedShapeRange.Count = 2 Then
                Return selectedShapeRange
            ElseIf selectedShapeRange.Count = 1 AndAlso selectedShapeRange.Type = MsoShapeType.msoGroup Then
                Dim selectedChildShapeRange = TryGetSelectedChildShapeRange()
                If selectedChildShapeRange IsNot Nothing AndAlso selectedChildShapeRange.Count = 2 Then
                    Return selectedChildShapeRange
                End If
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' TryGetShapesToShift first requires exactly one child selected inside a group, and that child
    ''' becomes the first shape. The user is then prompted for a second shape within the same group,
    ''' and the top-left shift runs only when that callback receives a shape.
    ''' </summary>
    Public Sub GetShapesAndShiftTopLeftPositions() Implements IDMPreslinkPptPitchbookiGlobal.GetShapesAndShiftTopLeftPositions
        Try
            Dim firstSelectedShape As Shape = Nothing
            Dim sourceShapes As List(Of Shape) = Nothing

            If Not TryGetShapesToShift(sourceShapes, firstSelectedShape) Then
                DMMsgBox("", "You must select only 1 shape within a group shape before using the 'Rearrange Top and Left Position of Shapes in Group' tool.", , dmPlainCaption)
                Return
            End If

            PromptUserToSelectSingleShape(
                Sub(secondSelectedShape As Shape)
                    ' A Nothing shape in the callback skips the shift, and no message is shown.
                    If secondSelectedShape IsNot Nothing Then
                        SafeShiftShapesByTopLeft(firstSelectedShape, secondSelectedShape)
                    End If
                End Sub,
                New PowerPointSelectionModelWithinGroupShape(mDOM.HostApp, True, PowerPointOriginalSelectionBehavior.InvalidateSelectionWithinOriginalSelection),
                Nothing,
                Nothing,
                True
                )
        Catch ex As Exception
            ' Any exception, including one raised while the prompt is being set up, ends with the
            ' same no-usable-group message, whatever its real cause.
            Utilities.Logger.LogError(ex)
            DMMsgBox("", MessageResources.ShapeToolFailed_NoUsableGroupInSelection, , dmPlainCaption)
        End Try
    End Sub

    ''' <summary>
    ''' Works like the top-left variant: the same selection checks and prompt, but the callback
    ''' shifts by center position.
    ''' </summary>
    Public Sub GetShapesAndShiftCenterPositions() Implements IDMPreslinkPptPitchbookiGlobal.GetShapesAndShiftCenterPositions
        Try
            Dim firstSelectedShape As Shape = Nothing
            Dim sourceShapes As List(Of Shape) = Nothing

            If Not TryGetShapesToShift(sourceShapes, firstSelectedShape) Then
                DMMsgBox("", "You must select only 1 shape within a group shape before using the 'Rearrange Center Position of Shapes in Group' tool.", , dmPlainCaption)
                Return
            End If

            PromptUserToSelectSingleShape(
                Sub(secondSelectedShape As Shape)
                    If secondSelectedShape IsNot Nothing Then
                        SafeShiftShapesByCenter(firstSelectedShape, secondSelectedShape)
                    End If
                End Sub,
                New PowerPointSelectionModelWithinGroupShape(mDOM.HostApp, True, PowerPointOriginalSelectionBehavior.InvalidateSelectionWithinOriginalSelection),
                Nothing,
                Nothing,
                True
                )
        Catch ex As Exception
            Utilities.Logger.LogError(ex)
            DMMsgBox("", MessageResources.ShapeToolFailed_NoUsableGroupInSelection, , dmPlainCaption)
        End Try
    End Sub

    ''' <summary>
    ''' The chosen shape is wrapped in PowerPointShapeInfo before it reaches the caller's handler.
    ''' If the handler is Nothing, the null-conditional Invoke makes the selection have no effect.
    ''' </summary>
    Public Sub GetPlaceholderToPitchlyExport(placeholderSelectedHandler As Action(Of DMInterfaces.Pitchbook.IPowerPointShapeInfo)) Implements IDMPreslinkPptPitchbookiGlobal.GetPlaceholderToPitchlyExport
        Try
            PromptUserToSelectSingleShape(
                Sub(selectedShape As Shape)
                    If selectedShape IsNot Nothing Then
                        placeholderSelectedHandler?.Invoke(New PowerPointShapeInfo(selectedShape))
                    End If
                End Sub,
                selectionModel:=New PowerPointSelectionModel(mDOM.HostApp, Nothing, False, False, PowerPointOriginalSelectionBehavior.IgnoreRelationToOriginalSelection),
                descriptionOfShape:="Placeholder"
            )
        Catch ex As Exception
            Utilities.Logger.LogError(ex)
            DMMsgBox("", MessageResources.PitchlyExportToPlaceholder_NoUsableShapeInSelection, , dmPlainCaption)
        End Try
    End Sub

    ''' <summary>
    ''' Succeeds only when there is a selection, its shape range is a group, and exactly one child
    ''' is selected. On success it fills the first shape and every item of the group in index order;
    ''' on failure the ByRef arguments are left untouched.
    ''' </summary>
    Private Shared Function TryGetShapesToShift(ByRef rShapes As List(Of Shape), ByRef rFirstSelectedShape As Shape) As Boolean
        Dim pptSelection As Selection = mDOM.HostApp.ActiveWindow.Selection
        Dim pptShapeRange As ShapeRange = SafePPTCalls.TryGetSelectedShapeRange
        Dim pptChildShapeRange As ShapeRange = SafePPTCalls.TryGetSelectedChildShapeRange

        ' OrElse short-circuits from left to right, so each Nothing check runs before the .Type or
        ' .Count read that would fail on Nothing.
        If pptSelection Is Nothing OrElse pptSelection.Type = PpSelectionType.ppSelectionNone OrElse
            pptShapeRange Is Nothing OrElse pptShapeRange.Type <> MsoShapeType.msoGroup OrElse
            pptChildShapeRange Is Nothing OrElse pptChildShapeRange.Count <> 1 Then

            Return False
        End If

        ' COM collections start at index 1, so index 1 is the single selected child that the check
        ' above ensured.
        rFirstSelectedShape = pptSelection.ChildShapeRange(1)
        rShapes = New List(Of Shape)()

        ' Every group member is collected, including the selected child itself.
        With pptSelection.ShapeRange.GroupItems
            For c As Integer = 1 To .Count
                rShapes.Add(.Item(c))
            Next
        End With

        Return True
    End Function

    ''' <summary>
    ''' Three prompts are nested. First the user picks a grouped grid or several shapes, then the
    ''' reference tombstone, then the shift configuration. SafeShiftTombstones runs only from the
    ''' innermost callback. sourceShapes and referenceTombstone are captured locals that the earlier
    ''' callbacks fill for the later ones.
    ''' </summary>
    Public Sub GetTombstonesAndShiftCenterPositions() Implements IDMPreslinkPptPitchbookiGlobal.GetTombstonesAndShiftCenterPositions
        Try
            Dim sourceShapes As New List(Of Shape)()
            Dim referenceTombstone As Shape = Nothing

            PromptUserToSelectShapes(
                finishedSelectionCallback:=Sub(tombstones As List(Of Shape))
                                          ' An empty or Nothing first selection ends the whole
                                          ' flow silently.
                                          If tombstones Is Nothing OrElse tombstones.Count = 0 Then
                                              Return
                                          End If

                                          sourceShapes = tombstones

                                          PromptUserToSelectSingleShape(
                                              finishedSelectionCallback:=Sub(tombstone As Shape)
                                                                       If tombstone IsNot Nothing Then
                                                                           referenceTombstone = tombstone

                                                                           ' A single group in the first step counts as a
                                                                           ' grouped grid. For example, one group holding six
                                                                           ' tombstones gets the within-group selection model
                                                                           ' and isGridGrouped True, while six loose shapes get
                                                                           ' the model that requires a choice inside the
                                                                           ' original selection.
                                                                           Dim isGroupUngrouping = sourceShapes.Count = 1 AndAlso sourceShapes(0).Type = MsoShapeType.msoGroup
                                                                           Dim selectionModel As PowerPointSelectionModel =
                                                                               If(isGroupUngrouping,
                                                                                  New PowerPointSelectionModelWithinGroupShape(mDOM.HostApp, False, PowerPointOriginalSelectionBehavior.IgnoreRelationToOriginalSelection),
                                                                                  New PowerPointSelectionModel(mDOM.HostApp, Nothing, False, False, PowerPointOriginalSelectionBehavior.RequireSelectionWithinOriginalSelection))

                                                                           PromptUserToConfigureTombstoneShift(
                                                                               finishedSelectionCallback:=Sub(configuration As ShapeTools.TombstoneShifter.Operation.Configuration)
                                                                                                          ' The shift needs both a configuration and a
                                                                                                          ' SelectedTombstone on it; otherwise the configured
                                                                                                          ' choice is dropped without a message.
                                                                                                          If configuration IsNot Nothing AndAlso configuration.SelectedTombstone IsNot Nothing Then
                                                                                                              SafeShiftTombstones(sourceShapes, referenceTombstone, configuration)
                                                                                                          End If
                                                                                                      End Sub,
                                                                               selectionModel:=selectionModel,
                                                                               isGridGrouped:=isGroupUngrouping
                                                                           )
                                                                       End If
                                                                   End Sub,
                                              selectionModel:=New PowerPointSelectionModel(mDOM.HostApp, Nothing, False, True, PowerPointOriginalSelectionBehavior.InvalidateSelectionWithinOriginalSelection),
                                              descriptionOfShape:="Tombstone",
                                              selectionPrompt:="Select the shape you would like to add to the grid."
                                          )
                                      End Sub,
                selectionModel:=New PowerPointGroupedOrUngroupedMultiShapeSelectionModel(mDOM.HostApp),
                descriptionOfShapes:="Tombstones",
                selectionPrompt:="Please choose a grouped grid or click and drag to select a group of shapes."
            )

        Catch ex As Exception
            ' Unlike the shift tools, a failure here is only logged; the user sees no message.
            Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Needs at least one selected shape and at least one table on the slide in view. The
    ''' configuration dialog then receives the shape count and the tables, and the operation runs in
    ''' its callback; a False result asks the user to undo and retry.
    ''' </summary>
    Public Sub AlignShapesToTable() Implements IDMPreslinkPptPitchbookiGlobal.AlignShapesToTable
        Try
            Dim selectedShapes As Microsoft.Office.Interop.PowerPoint.Shape() = SafePPTCalls.TryGetSelectedShapeRange()?.Shapes()

            If selectedShapes Is Nothing OrElse selectedShapes.Length < 1 Then
                DMMsgBox("", "You must select at least one shape before using the 'Align to PowerPoint Table Row/Column' tool.", , dmPlainCaption)
                Return
            End If

            ' When the view has no slide, tables becomes Nothing through the null-conditional
            ' call, and the user gets the no-table message.
            Dim slide As Slide = mDOM.HostApp.ActiveWindow.View.Slide
            Dim tables As Table() = slide?.Tables()

            If tables Is Nothing OrElse tables.Length < 1 Then
                DMMsgBox("", "There must be at least one table on the slide to align shapes to before using the 'Align to PowerPoint Table Row/Column' tool.", , dmPlainCaption)
                Return
            End If

            ShapeTools.AlignShapesToTable.Operation.PromptUserToConfigure(selectedShapes.Length, tables,
                                                                          Sub(configuration As ShapeTools.AlignShapesToTable.Operation.Configuration)
                                                                              If Not ShapeTools.AlignShapesToTable.Operation.TryPerformOperation(selectedShapes, configuration) Then
                                                                                  DMMsgBox("", "BelreVo encountered an unexpected error while performing the operation. Please use PowerPoint's 'Undo' and try again.", , dmPlainCaption)
                                                                              End If
                                                                          End Sub
                                                                         )

        Catch ex As Exception
            Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The shapes to align are taken from the selection before the prompt, and the chart is picked
    ''' afterwards. The shapes are then sorted into left-to-right reading order before the alignment
    ''' view is launched.
    ''' </summary>
    Public Sub AlignShapesToChart() Implements IDMPreslinkPptPitchbookiGlobal.AlignShapesToChart
        Try
            Dim selectedShapes As Microsoft.Office.Interop.PowerPoint.Shape() = SafePPTCalls.TryGetSelectedShapeRange()?.Shapes()

            If selectedShapes Is Nothing OrElse selectedShapes.Length < 1 Then
                DMMsgBox("", "You must select at least one shape before using the 'Align to PowerPoint Bar Chart' tool.", , dmPlainCaption)
                Return
            End If

            PromptUserToSelectSingleShape(
                Sub(chartShape As Shape)
                    If chartShape IsNot Nothing Then
                        ' BeginUndo is paired with EndUndo in the Finally block, so the undo
                        ' bracket is closed whether the launch succeeds, throws the tool's own
                        ' exception, or throws anything else.
                        mDOM.oDMPPTLib.iPres.BeginUndo()
                        Try
                            ShapeTools.AlignShapesToChart.AlignToChartViewLauncher.Launch(chartShape, ShapeTools.ShapeToolsUtilities.GetLeftToRightReadingOrderOfShapes(selectedShapes))
                        Catch ex As ShapeTools.AlignShapesToChart.AlignShapesToChartException
                            DMMsgBox("", ex.Message, , dmPlainCaption)
                        Catch ex As Exception
                            Dim errMsg As String = $"An error occured while performing the {NameOf(AlignShapesToChart)} operation."
                            Utilities.Logger.LogError(errMsg, ex)
                            DMMsgBox("", errMsg, , dmPlainCaption)
                        Finally
                            mDOM.oDMPPTLib.iPres.EndUndo("Align Shapes To Bar Chart")
                        End Try
                    End If
                End Sub,
                selectionModel:=New PowerPointSelectionModel(mDOM.HostApp, Nothing, False, True, PowerPointOriginalSelectionBehavior.InvalidateSelectionWithinOriginalSelection),
                descriptionOfShape:="2D Column or Bar Chart"
            )
        Catch ex As Exception
            Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub AutoFormatShapesToGrid() Implements IDMPreslinkPptPitchbookiGlobal.AutoFormatShapesToGrid
        Try
            ' Begin must succeed first; a positive code is shown through LocateResultMsg, and the
            ' tool does not open.
            Dim beginResult As Integer = mPPTDLL.Begin
            If beginResult > 0 Then
                DMMsgBox("", mPL.LocateResultMsg(beginResult) & ".", , dmPlainCaption)
                Exit Sub
            End If

            Dim selectedShapes = SafePPTCalls.TryGetSelectedShapeRange()?.Shapes()

            ' At least two shapes are needed to form a grid; with one shape or none, the user gets
            ' a message.
            If selectedShapes Is Nothing OrElse selectedShapes.Count < 2 Then
                DMMsgBox("", "You must select at least 2 shapes before using the 'Auto-Format Shapes To Grid' tool.", , dmPlainCaption)
                Return
            End If

            ' The slide is captured before the view opens, so the callback formats onto the slide
            ' that was active at launch even if the user moves to another slide.
            Dim slide As Slide = mDOM.HostApp.ActiveWindow.View.Slide
            Dim onModelAccepted = Sub(model As ShapeTools.AutoFormatShapesToGrid.Model)
                                      ' The formatting, the usage log and the optional placeholder
                                      ' delete all happen between BeginUndo and the EndUndo call
                                      ' named "Auto Format Shapes To Grid".
                                      mDOM.oDMPPTLib.iPres.BeginUndo()
                                      ShapeTools.AutoFormatShapesToGrid.GridShapeAlignment.FormatShapesIntoGrid(slide, selectedShapes, model)
                                      ' The usage event records the chosen order as its
                                      ' ArrangeOrder property.
                                      Utilities.Logger.LogActionIdAsUsage("RalroMexPowerPoint.AutoFormatShapesToGrid.Accepted", New Dictionary(Of String, String) From {
                                                               {"ArrangeOrder", model.OrderShapesBy.ToString}
                                                               }
                                      )
                                      ' The placeholder is deleted only when the model asks for
                                      ' it, and only after the shapes have been formatted.
                                      If (model.DeletePlaceholderShapeUponAlignment) Then
                                          model.PlaceholderShape.Delete()
                                      End If
                                      mDOM.oDMPPTLib.iPres.EndUndo("Auto Format Shapes To Grid")
                                  End Sub
            Dim view As New ShapeTools.AutoFormatShapesToGrid.View(New ShapeTools.AutoFormatShapesToGrid.ViewModel(selectedShapes), onModelAccepted)

            view.Show()

        Catch ex As Exception
            Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub StackShapesUp() Implements IDMPreslinkPptPitchbookiGlobal.StackShapesUp
        ' The four stack commands differ only in the StackDirection passed to the launcher.
        ShapeTools.StackShapes.StackShapesViewLauncher.Launch(ShapeTools.StackShapes.StackDirection.Up)
    End Sub

    Public Sub StackShapesDown() Implements IDMPreslinkPptPitchbookiGlobal.StackShapesDown
        ShapeTools.StackShapes.StackShapesViewLauncher.Launch(ShapeTools.StackShapes.StackDirection.Down)
    End Sub

    Public Sub StackShapesRight() Implements IDMPreslinkPptPitchbookiGlobal.StackShapesRight
        ShapeTools.StackShapes.StackShapesViewLauncher.Launch(ShapeTools.StackShapes.StackDirection.Right)
    End Sub

    Public Sub StackShapesLeft() Implements IDMPreslinkPptPitchbookiGlobal.StackShapesLeft
        ShapeTools.StackShapes.StackShapesViewLauncher.Launch(ShapeTools.StackShapes.StackDirection.Left)
    End Sub

    ''' <summary>
    ''' When the PitchlySidebar feature is active, a general event asks the sidebar to show its tab,
    ''' and no window is involved. Otherwise an already open PitchlyWindow is restored if minimized
    ''' or activated if not, and a new window is built only when none is open.
    ''' </summary>
    Public Sub LaunchPitchly() Implements IDMPreslinkPptPitchbookiGlobal.LaunchPitchly
        Try
            'this treats PitchlySidebar as synononmous with exporting to PowerPoint Online, the intended feature.
            'It is possible that we discover in future that we need to add an additional check of whether Pitchly
            'is also enabled if we determine we want more granularity. It is also possible we may need to adjust how
            'we control if Pitchly exports to PowerPoint Desktop and/or PowerPoint Online, e.g. target specific buttons
            'separately (and not via a shared panel) if we wish for finer grain control.
            If AtlasProductValidity.IsAtlasFeatureActive("PitchlySidebar") Then
                Utilities.Logger.LogDebug("Launching Sidebar Pitchly tab")
                mDOM.DMCoiCom().SubmitGeneralEvent(mDOM.HostApp, "Sidebar.ShowPitchlyTab", Nothing)
            Else
                Dim pitchlyWindow = BrataRex.Pitchly.PitchlyWindow.OpenedWindow
                If pitchlyWindow IsNot Nothing Then
                    If pitchlyWindow.WindowState = System.Windows.WindowState.Minimized Then
                        Utilities.Logger.LogDebug("Restoring minimized Pitchly dialog") 'minimize currently leaves this button active!
                        pitchlyWindow.WindowState = System.Windows.WindowState.Normal
                    Else
                        Utilities.Logger.LogDebug("Activating opened Pitchly dialog")
                        BrataRex.Pitchly.PitchlyWindow.OpenedWindow.Activate()
                    End If
                Else
                    Utilities.Logger.LogDebug("Launching new Pitchly dialog")
                    ' No Pitchly dialog open so create a new one
                    Dim insertPitchbookSlidesService As IInsertPitchbookSlidesUrlService = PowerPointServiceCollection.GetInsertPitchbookSlidesUrlService()
                    Dim slideSizeService As ISlideSizeService = PowerPointServiceCollection.GetSlideSizeService()
                    ' The new window gets the slide insert and slide size services and a command
                    ' that shows the element-limit message.
                    Dim window = New BrataRex.Pitchly.PitchlyWindow(insertPitchbookSlidesService,
                                                      slideSizeService,
                                                      New RelayCommand(AddressOf ConfigureMessageBox))
                    window.Show()
                End If
            End If
        Catch ex As Exception
            Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Used as the RelayCommand for both the window and the view model. The leading space and the
    ''' padded line after vbLf are part of the text shown to the user.
    ''' </summary>
    Private Shared Sub ConfigureMessageBox()
        DMMsgBox("", " " + "You must select no more than 80 Elements per Export.  Please go back and reduce your selection." + vbLf + "               ", , dmPlainCaption)
    End Sub

    Public Sub InsertLogos() Implements IDMPreslinkPptPitchbookiGlobal.InsertLogos
        Try
            Using viewModel = New InsertLogosViewModel()
                ' Its window (Logos/InsertLogos.xaml) is left out of the build: the logo search it binds is in no file.
                Throw New NotImplementedException("InsertLogos: the Insert Logos window is left out of the build")
            End Using
        Catch ex As Exception
            Utilities.Logger.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The text depends on the error count. Nothing or an empty list gives a general message, one
    ''' name is quoted alone, and several are joined with commas; for example, "A" and "B" give
    ''' "following references: A, B." Count is the LINQ extension, so the sequence is enumerated.
    ''' </summary>
    Private Shared Function UpdateLogoErrorMessage(referencesErrors As IEnumerable(Of String)) As String
        If referencesErrors Is Nothing OrElse referencesErrors.Count = 0 Then
            Return "Belrevo was unable to update the logos associated with the references." + vbLf + vbLf +
                "Please review your saved references in Reference Manager (BelreVo > Manage Data > Reference Manager) and verify they have not been deleted or renamed."
        ElseIf referencesErrors.Count = 1 Then
            Return $"Belrevo was unable to update the logo associated with the following reference: {referencesErrors.First}." + vbLf + vbLf +
                "Please review your saved references in Reference Manager (BelreVo > Manage Data > Reference Manager) and verify it has not been deleted or renamed."
        Else
            Return $"Belrevo was unable to update the logos associated with the following references: {String.Join(", ", referencesErrors)}." + vbLf + vbLf +
                "Please review your saved references in Reference Manager (BelreVo > Manage Data > Reference Manager) and verify they have not been deleted or renamed."
        End If
    End Function

    ''' <summary>
    ''' As an Async Sub it cannot be awaited by its caller, so the Try block here is the only
    ''' handler for errors raised after the await. Every slide of the active presentation is
    ''' processed, and a False result lists ReferenceErrors.
    ''' </summary>
    Public Async Sub UpdateAllLogos() Implements IDMPreslinkPptPitchbookiGlobal.UpdateAllLogos
        Try
            Dim logoUpdater = New LogoUpdater()
            If Not Await logoUpdater.UpdateLogosInSlides(mDOM.HostApp.ActivePresentation.Slides()) Then
                DMMsgBox("", UpdateLogoErrorMessage(logoUpdater.ReferenceErrors), , dmPlainCaption)
            End If
        Catch ex As Exception
            Dim errMsg As String = $"An error occured while performing the {NameOf(UpdateAllLogos)} operation."
            Utilities.Logger.LogError(errMsg, ex)
            DMMsgBox("", errMsg, , dmPlainCaption)
        End Try
    End Sub

    ''' <summary>
    ''' Only a shapes selection is processed; text or slide selections, or no selection, return
    ''' without a message.
    ''' </summary>
    Public Async Sub UpdateLogos() Implements IDMPreslinkPptPitchbookiGlobal.UpdateLogos
        Try
            Dim sel As Selection = mDOM.HostApp.ActiveWindow.Selection

            If sel.Type <> PpSelectionType.ppSelectionShapes Then Return

            Dim logoUpdater = New LogoUpdater()
            If Not Await logoUpdater.UpdateLogos(sel.ShapeRange()) Then
                DMMsgBox("", UpdateLogoErrorMessage(logoUpdater.ReferenceErrors), , dmPlainCaption)
            End If
        Catch ex As Exception
            Dim errMsg As String = $"An error occured while performing the {NameOf(UpdateLogos)} operation."
            Utilities.Logger.LogError(errMsg, ex)
            DMMsgBox("", errMsg, , dmPlainCaption)
        End Try
    End Sub

    ''' <summary>
    ''' Call the Factory to Initiate the Pitchly Document WebControl UI
    ''' </summary>
    Public Function CreatePitchlyControlViewModel() As DMInterfaces.Pitchly.IPitchlyViewModel Implements IDMPreslinkPptPitchbookiGlobal.CreatePitchlyControlViewModel
        ' The services are fetched and a new ServiceBrokerClass is made on every call, so each
        ' view model gets its own instances.
        Dim service As IInsertPitchbookSlidesUrlService = PowerPointServiceCollection.GetInsertPitchbookSlidesUrlService()
        Dim slideSize As ISlideSizeService = PowerPointServiceCollection.GetSlideSizeService()
        ' Return PitchlyControlModel to the PitchlyDocument WebControl
        Return New BrataRex.Pitchly.ViewModels.PitchlyViewModel(New BelreVo.Interop.DataService.ServiceBrokerClass(),
                                                                  service,
                                                                  slideSize,
                                                                  New RelayCommand(AddressOf ConfigureMessageBox))
    End Function

#Region "PitchFlair"

    Public Sub PitchFlair() Implements IDMPreslinkPptPitchbookiGlobal.PitchFlair
        Try
            ' The pitchbook is read first; the window opens only when that read produced
            ' ShapeData. The same failure message command goes to both the view model and the
            ' window.
            Dim viewModel = New Global.DMPresLinkPPT.PitchFlair.ViewModel(New RelayCommand(AddressOf PitchFlairMessageBox))
            viewModel.ReadPitchbookCommand.Execute(Nothing)

            If viewModel.ShapeData IsNot Nothing Then
                With New Global.DMPresLinkPPT.PitchFlair.MainWindow(viewModel, New RelayCommand(AddressOf PitchFlairMessageBox))
                    ' ShowDialog keeps this method waiting until the window closes.
                    .ShowDialog()
                End With
            End If

        Catch ex As Exception
            Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Private Sub PitchFlairMessageBox()
        ' Shown through the RelayCommand when the view model or window reports that it could not
        ' update shapes.
        DMMsgBox("", "BelreVo was unable to update your shapes, please try again. If issue persists, please contact BelreVo support.", , dmPlainCaption)
    End Sub

    <System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage()>
    Public Sub SmartPaste() Implements IDMPreslinkPptPitchbookiGlobal.SmartPaste
        Try
            ' Whitespace-only clipboard text counts as empty, and the user is told the paste is
            ' not possible.
            Dim newCell = System.Windows.Clipboard.GetText
            If String.IsNullOrWhiteSpace(newCell) Then
                DMMsgBox("", "No text in clipboard. Unable to paste.", , dmPlainCaption)
                Return
            End If
            ' The disclaimer step runs before the reslide, so its settings logic applies to every
            ' smart paste.
            Global.DMPresLinkPPT.PitchFlair.Services.ReSlideDisclaimer.ShowAndUseSettingsLogic()
            ReslideSelectedShapes(newCell)
        Catch ex As Exception
            Utilities.Logger.LogError(ex)
        End Try
    End Sub

    Public Sub ReslideSelectedShapes(newContent As String) Implements IDMPreslinkPptPitchbookiGlobal.ReslideSelectedShapes
        Try
            ' Reads the pitchbook the same way as PitchFlair but shows no window: the content is
            ' set and generated directly. When the read gives no ShapeData, newContent is ignored
            ' without a message.
            Dim viewModel = New Global.DMPresLinkPPT.PitchFlair.ViewModel(New RelayCommand(AddressOf PitchFlairMessageBox))
            viewModel.ReadPitchbookCommand.Execute(Nothing)

            If viewModel.ShapeData IsNot Nothing Then
                viewModel.NewContentText = newContent
                viewModel.GenerateContentCommand.Execute(Nothing)
            End If
        Catch ex As Exception
            Utilities.Logger.LogError(ex)
        End Try
    End Sub

#End Region

#Region "InsertPitchbookPowerPointSlides"
    ''' <summary>
    ''' When options is Nothing, no slides are inserted and the task completes without error. The
    ''' converter gets the host app and two function references so it can turn the options into
    ''' presentation and shape objects. Errors are logged and rethrown, so awaiting callers see
    ''' them.
    ''' </summary>
    Public Async Function InsertPitchbookPowerPointSlidesFromBase64Async(
           base64String As String,
           options As DMInterfaces.Pitchbook.Models.PrimitivesApi.InsertPitchbookPowerPointSlidesOptions
       ) As Task Implements DMInterfaces.Pitchbook.IDMPreslinkPptPitchbookiGlobal.InsertPitchbookPowerPointSlidesFromBase64Async

        Try
            Dim insertBase64SlidesService = PowerPointServiceCollection.GetInsertPitchbookBase64SlidesService()
            If options IsNot Nothing Then
                Dim converter As New Pitchbook.Services.InsertPitchbookPowerPointSlidesOptionsConverter(mDOM.HostApp,
                                                                                                        AddressOf DMPPTLib.SafePPTCalls.TryGetActivePresentation,
                                                                                                        AddressOf mDOM.oDMPPTLib.iPPTShape.GetShapeByID)
                Await insertBase64SlidesService.InsertSlidesFromBase64Async(base64String, converter.ConvertPrimitivesApiOptions(options))
            End If
        Catch ex As Exception
            Utilities.Logger.LogError(ex)
            Throw
        End Try
    End Function

    Public Async Function InsertPowerPointSlidesFromBase64Async(
        base64String As String,
        targetSlideId As String,
        targetPresentationFullName As String) As Task(Of IReadOnlyList(Of DMInterfaces.Pitchbook.Models.PrimitivesApi.InsertedSlideInfo)) Implements DMInterfaces.Pitchbook.IDMPreslinkPptPitchbookiGlobal.InsertPowerPointSlidesFromBase64Async

        Try
            ' A direct pass-through to the base64 service; any error is logged and rethrown to the
            ' awaiting caller.
            Return Await PowerPointServiceCollection.GetInsertPitchbookBase64SlidesService().InsertSlidesFromBase64Async(base64String, targetSlideId, targetPresentationFullName)
        Catch ex As Exception
            Utilities.Logger.LogError(ex)
            Throw
        End Try

    End Function

    Public Async Function InsertPowerPointSlidesFromBase64WithSourceFormattingAsync(
        base64String As String,
        targetSlideId As String,
        targetPresentationFullName As String) As Task(Of IReadOnlyList(Of DMInterfaces.Pitchbook.Models.PrimitivesApi.InsertedSlideInfo)) Implements DMInterfaces.Pitchbook.IDMPreslinkPptPitchbookiGlobal.InsertPowerPointSlidesFromBase64WithSourceFormattingAsync

        Try
            ' Same as InsertPowerPointSlidesFromBase64Async, but calls the service's
            ' source-formatting variant.
            Return Await PowerPointServiceCollection.GetInsertPitchbookBase64SlidesService().InsertSlidesFromBase64WithSourceFormattingAsync(base64String, targetSlideId, targetPresentationFullName)
        Catch ex As Exception
            Utilities.Logger.LogError(ex)
            Throw
        End Try

    End Function
#End Region

#Region "Chef"
    Public Function GetSelectedShapes() As IEnumerable(Of DMInterfaces.Pitchbook.IPowerPointShapeInfo) Implements IDMPreslinkPptPitchbookiGlobal.GetSelectedShapes
        Try
            ' With no selection, an empty list is returned rather than Nothing. ToList wraps every
            ' shape before returning, and errors are rethrown to the caller.
            Dim shapes = SafePPTCalls.TryGetSelectedShapeRange()?.Shapes()
            If (shapes Is Nothing) Then
                Return New List(Of DMInterfaces.Pitchbook.IPowerPointShapeInfo)()
            End If
            Return shapes.Select(Function(selectedShape As Shape)
                                     Return New PowerPointShapeInfo(selectedShape)
                                 End Function).ToList()
        Catch ex As Exception
            Utilities.Logger.LogError(ex)
            Throw
        End Try
    End Function
#End Region

#Region "Refresh Shape Links for OI Remote"

    ''' <summary>
    ''' Refresh shape links for OI Remote Add-In integration
    ''' </summary>
    Public Function UpdateLinkItemsForOIRemote(shapes() As Models.PrimitivesApi.ShapeRef, options As Models.PrimitivesApi.RefreshShapeLinksOptions) As Models.PrimitivesApi.RefreshShapeLinksResult Implements IDMPreslinkPptPitchbookiGlobal.UpdateLinkItemsForOIRemote
        Try
            ' A new refresher is made on each call with this iGlobal. Any exception becomes a
            ' result with Error True and an empty FailedRefreshes array, so callers always get an
            ' object back.
            Dim deckLinkRefresher As New UpdateLinksForOIRemote(Me)
            Return deckLinkRefresher.UpdateLinkItemsForOIRemote(shapes, options)
        Catch ex As Exception
            Utilities.Logger.LogError("Failed to refresh links for OI remote", ex)
            Return New Models.PrimitivesApi.RefreshShapeLinksResult() With {
                .Error = True,
                .FailedRefreshes = Array.Empty(Of Models.PrimitivesApi.FailedRefreshShapeLink)()
            }
        End Try
    End Function

#End Region

#Region "ExcelProcess"
    Public Function GetExcelAvailability() As Models.PrimitivesApi.ExcelProcessState Implements IDMPreslinkPptPitchbookiGlobal.GetExcelAvailability
        ' Re-using existing code mDom.ExcelIsRunning() which is complicated and shows UI
        ' Just find the value of CallXL() to determine availability
        If mDOM.CallXL() Is Nothing Then
            Return New Models.PrimitivesApi.ExcelProcessState(Models.PrimitivesApi.ExcelAvailability.Unavailable)
        Else
            Return New Models.PrimitivesApi.ExcelProcessState(Models.PrimitivesApi.ExcelAvailability.Available)
        End If
    End Function
#End Region

    Public Function SwitchSmartComponent(shape As Models.PrimitivesApi.ShapeRef, selectedComponent As String) As Models.PrimitivesApi.ShapeRef() Implements IDMPreslinkPptPitchbookiGlobal.SwitchSmartComponent
        ' There is no Try here, so unlike most methods in this class, errors from the switch reach
        ' the caller.
        Dim smartComponentSwitcher As New SmartComponent.SwitchSmartComponent(Me)
        Return smartComponentSwitcher.PerformSwitch(shape, selectedComponent)
    End Function

#Region "Open In PowerPoint"


    ''' <summary>
    ''' Set only by the constructors and read only through FindShapeForShapeRef.
    ''' </summary>
    Private ReadOnly _shapeUtils As IShapeUtils

    ''' <summary>
    ''' Seam that turns a ShapeRef plus a presentation id into a live Shape; tests can supply their
    ''' own through the Friend constructor.
    ''' </summary>
    Public Interface IShapeUtils
        Function FindShapeForShapeRef(shapeRef As DMInterfaces.Pitchbook.Models.PrimitivesApi.ShapeRef, openPresentationId As String) As Shape
    End Interface

    Public Delegate Function TryGetActivePresentationDelegate(app As Microsoft.Office.Interop.PowerPoint.Application) As Presentation
    Public Delegate Function GetShapeByIdDelegate(
            pres As Presentation,
            slideId As Integer,
            shapeId As Integer
        ) As Shape

    ''' <summary>
    ''' Resolves the shape, returning Nothing if it is not found. Text links come first; only when
    ''' AppendTextLinkItemsOfShape returns False is the shape's own link probed. Each link becomes a
    ''' PresLinkFileContent with LocateResult dmLocateFileNA and Bytes left Nothing.
    ''' ReadPresLinkFileBytes takes the same FolderPath, FileName and FileUID fields.
    ''' </summary>
    Public Function GetPresLinkInfoForShape(shapeRef As DMInterfaces.Pitchbook.Models.PrimitivesApi.ShapeRef, openPresentationId As String) As DMInterfaces.Pitchbook.Models.PrimitivesApi.PresLinkFileContent() Implements DMInterfaces.Pitchbook.IDMPreslinkPptPitchbookiGlobal.GetPresLinkInfoForShape
        Try
            Dim foundShape As Shape = FindShapeForShapeRef(shapeRef, openPresentationId)
            If foundShape Is Nothing Then
                Return Nothing
            End If

            ' Copied code from cMaestro.GetLinkedFiles
            Dim refCollect As New iCollection()
            If Not mPPTDLL.AppendTextLinkItemsOfShape(foundShape, refCollect, False) Then
                Dim linkItem As New cLinkItem()
                'This linkItem created not for the purposes of making any actual link, but just to locate any link to the shape.
                linkItem.InitShapeLink(foundShape, True)
                linkItem.Load(True)
                ' Only the no-links result is excluded; any other locate result, including
                ' failures, is still listed.
                If Not linkItem.SrcLM.LocateResult = mDOM.oDMVBLib.iConst2.dmLocateNoLinks Then
                    refCollect.Add(linkItem, Nothing)
                End If
            End If

            Dim refList As New List(Of DMInterfaces.Pitchbook.Models.PrimitivesApi.PresLinkFileContent)
            For Each linkItem As cLinkItem In refCollect
                refList.Add(New DMInterfaces.Pitchbook.Models.PrimitivesApi.PresLinkFileContent() With {
                    .FileName = linkItem.SrcLM.FileName,
                    .FolderPath = linkItem.SrcLM.Path,
                    .SheetSlideName = linkItem.SrcLM.DMSheetSlide,
                    .Landmark = linkItem.SrcLM.NameConcat,
                    .FileUID = linkItem.SrcLM.FileUID,
                    .LocateResult = mDOM.oDMVBLib.iConst2.dmLocateFileNA,
                    .Bytes = Nothing
                })
            Next

            Return refList.ToArray()
        Catch ex As Exception
            Utilities.Logger.LogError("GetPresLinkInfoForShape failed", ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Refuses folders that start with "http" in any case, and refuses any FileUID. If the workbook
    ''' is open in Excel, a copy is saved to a temp file and read back; otherwise the file is read
    ''' from disk. For example, "C:\Data" and "Deal.xlsx" give "C:\Data\Deal.xlsx".
    ''' </summary>
    Public Function ReadPresLinkFileBytes(folderPath As String, fileName As String, fileUID As String) As Byte() Implements DMInterfaces.Pitchbook.IDMPreslinkPptPitchbookiGlobal.ReadPresLinkFileBytes
        Try
            If (Not String.IsNullOrEmpty(folderPath) AndAlso folderPath.StartsWith("http", StringComparison.OrdinalIgnoreCase)) Then
                Throw New IO.IOException($"Path '{folderPath}' is a remote URL and cannot be read locally.")
            End If
            If (Not String.IsNullOrEmpty(fileUID)) Then
                Throw New IO.IOException("Files with a FileUID cannot be read locally.")
            End If

            ' If() turns a Nothing folder into an empty string, so the combined path is fileName
            ' alone, resolved against the current directory.
            Dim fullPath = IO.Path.Combine(If(folderPath, String.Empty), fileName)

            ' check if file is open in Excel
            Dim xlWorkbook As Object = Nothing
            ' The workbook match uses late-bound FullName compared without regard to case. The
            ' reference is kept after ExcelStatus is disposed and is used for SaveCopyAs below.
            Using status As New ExcelStatus()
                If (status.CanLinkToExcel) Then
                    For Each workbook In CType(status.ExcelAppReference.Workbooks, IEnumerable)
                        If (String.Equals(CStr(workbook.FullName), fullPath, StringComparison.OrdinalIgnoreCase)) Then
                            xlWorkbook = workbook
                            Exit For
                        End If
                    Next
                End If
            End Using

            If (xlWorkbook IsNot Nothing) Then
                ' File is open in Excel
                Dim tempPath = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetFileNameWithoutExtension(fileName) & "_" & IO.Path.GetRandomFileName() & IO.Path.GetExtension(fileName))
                Try
                    ' SaveCopyAs writes the workbook as Excel currently holds it, so the bytes
                    ' include unsaved edits, and the open file itself is never read directly.
                    xlWorkbook.SaveCopyAs(tempPath)
                    Return IO.File.ReadAllBytes(tempPath)
                Finally
                    ' A failed delete is swallowed so it cannot replace the returned bytes or hide
                    ' an exception from the read.
                    Try
                        If (IO.File.Exists(tempPath)) Then
                            IO.File.Delete(tempPath)
                        End If
                    Catch
                    End Try
                End Try
            Else
                ' File is not open in Excel
                Return IO.File.ReadAllBytes(fullPath)
            End If
        Catch ex As Exception
            Utilities.Logger.LogError("ReadPresLinkFileBytes failed", ex)
            Throw
        End Try
    End Function

    Private Function FindShapeForShapeRef(shapeRef As DMInterfaces.Pitchbook.Models.PrimitivesApi.ShapeRef, openPresentationId As String) As Shape
        ' All shape lookups go through the injected _shapeUtils, so the constructor choice decides
        ' how ShapeRefs are resolved.
        Return _shapeUtils.FindShapeForShapeRef(shapeRef, openPresentationId)
    End Function

#End Region

End Class
End Namespace
