' Gathers link-refresh helpers: a progress-meter wrapper around the linked-item refresh,
' resolution of a source file's version, a placeholder document when Word shows no window, an
' Office-version check for left indents, and plain font formatting of a range. Shared state lives
' in mDOM (HostApp, oDMLinkLib) and in mPL's ResolveVersion flag.
Option Explicit On
Option Strict On

Imports DMUtilities
Imports DMVBLibB
Imports DMVBLibB.AtlasServer
Imports DMLinkLib
Imports DMLinkLib.LinkHealing
Imports BelreVo.Interop.OfficeProgressMeter
Imports BelreVo.Office.Productivity
Imports EvtaTra
Imports EvtaTra.Utilities
Imports Word = Microsoft.Office.Interop.Word


' ************************************************************************
' mWordDLL
' contains single copies of functions from mWord and mWord5 to
' be called from the WordDLL
' ************************************************************************
Friend Module mWordDLL

    Private Sub UpdateLinkedShapeItemsWithProgressMeter(vLinkObjects As iCollection, vAdjustRanges As Object, vFromXL As Boolean, vSilent As Boolean, ByRef rShowErrs As Boolean, ByRef rCancelled As Boolean, ByRef rCancelNotLoggedIn As Boolean, ByRef rRestoreFullScale As Boolean, ByRef rOKs As Integer)
        Dim oProgressMeter As New BelreVo.Utilities.OfficeProgressMeter.ProgressMeter

        Try
            oProgressMeter.Start(DMVBLibB.mConst.dmPlainCaption, "Refreshing Linked Items", False, CType(mDOM.WordHWnd(), Integer), True)
            UpdateLinkedShapesItems(oProgressMeter, vLinkObjects, vAdjustRanges, vFromXL, rShowErrs, rCancelled, rRestoreFullScale, rOKs, vSilent)
        Finally
            ' Complete runs in Finally so the meter closes even when the refresh throws.
            oProgressMeter.Complete(False)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the linked items from their sources: the Word linking engine, which no file holds.
    ''' </summary>
    Private Sub UpdateLinkedShapesItems(vProgressMeter As BelreVo.Utilities.OfficeProgressMeter.ProgressMeter, vLinkObjects As iCollection, vAdjustRanges As Object, vFromXL As Boolean, ByRef rShowErrs As Boolean, ByRef rCancelled As Boolean, ByRef rRestoreFullScale As Boolean, ByRef rOKs As Integer, vSilent As Boolean)
        Throw New NotImplementedException("UpdateLinkedShapesItems: no file holds the Word linking engine")
    End Sub

    ''' <summary>
    ''' Returns (failed, result, updates). Failed is True only when creating or running the resolver
    ''' threw, and then the other two are default values, so check it first.
    ''' </summary>
    Private Function ResolveFileVersion(vSrcLM As iSrcLM, lMySrcFile As iSrcFile, vForRefresh As Boolean, isSharePointOnlineLinkHealingEnabled As Boolean,
                                                            Optional vSilent As Boolean = False) As (Boolean, LinkHealingResultType, FileVersionUpdates)

        '       - If the version is not a DMS file, then we will ask to resolve the
        '           version.
        '           - If the user has already been asked, then don't ask the question again.
        Dim lResolveFV As ILocateSourceVersionResolver
        Dim lResult As (LinkHealingResultType, FileVersionUpdates)

        ' A DMS file with SharePoint Online healing off returns at once with ContinueOperation and
        ' no updates. A non-DMS file, or any file with that healing on, goes to the resolver.
        If vSrcLM.IsDmsFile AndAlso Not isSharePointOnlineLinkHealingEnabled Then
            ' DMS files have an ID, don't need to resolve version (unless we're using SharePoint Online)
            Return (False, LinkHealingResultType.ContinueOperation, Nothing)
        End If

        Try
            lResolveFV = mDOM.oDMLinkLib.iPublic.CreateLocateSourceVersionResolver()
            ' The lambda lets the resolver switch off mPL.ResolveVersion so later links are not
            ' asked again.
            lResult = lResolveFV.ResolveFileVersion(vSrcLM, lMySrcFile, vForRefresh, Sub() mPL.SetResolveVersion(False), vSilent)
            Return (False, lResult.Item1, lResult.Item2)
        Catch ex As Exception
            Logger.LogError(ex)
            Return (True, Nothing, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Returns the added document only when no Word window is visible. Otherwise, or on error, the
    ''' function ends without Return and yields Nothing.
    ''' </summary>
    Private Function CreateDummyDocIfNeeded() As Word.Document
        Try
            If Not HasVisibleWindows() Then
                Dim newDoc As Word.Document = mDOM.HostApp.Documents.Add()
                Logger.LogDebug("Creating dummy doc since there are no visible docs: " & newDoc.Name)
                Return newDoc
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Function

    Private Function HasVisibleWindows() As Boolean
        ' Stops at the first visible window. With none visible, the loop ends and the Boolean
        ' default False is returned.
        For Each wd As Word.Window In mDOM.HostApp.Windows
            If wd.Visible Then Return True
        Next
    End Function

    Private Sub RestoreLeftIndentIfNeeded(originalIndent As Double, ByRef leftIndent As Double)
        Dim version As Integer = VersionUtility.OfficeVersionToInteger(mDOM.HostApp.Version)
        ' On Office 2013 or newer, leftIndent is set back to originalIndent. Older versions keep
        ' the caller's value.
        If VersionUtility.IsVersionEqualOrNewerThan2013(CStr(version)) Then
            leftIndent = originalIndent
        End If
    End Sub

    Private Sub FormatFont(vRange As Word.Range,
                           Optional vFontName As String = "Fenrotix FG",
                           Optional vSize As Single = 10, Optional vBold As Boolean = False,
                           Optional vItalic As Boolean = False, Optional vUnderline As Integer = 0)
        vRange.Font.Size = vSize
        ' CInt(True) is -1, which Word takes as on, and CInt(False) is 0.
        vRange.Bold = CInt(vBold)
        vRange.Italic = CInt(vItalic)
        vRange.Underline = CType(vUnderline, Word.WdUnderline)
        vRange.Font.Name = vFontName
        ' Spacing is zeroed on every paragraph the range touches.
        vRange.ParagraphFormat.SpaceBefore = 0
        vRange.ParagraphFormat.SpaceAfter = 0
    End Sub

End Module
