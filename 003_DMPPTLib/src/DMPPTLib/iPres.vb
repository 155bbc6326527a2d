Imports DMPPTLib
Imports System.IO
Imports DMDMSLib
Imports EvtaTra
Imports EvtaTra.Utilities

Namespace DMPPTLib
Partial Public Class iPres

    Public Shared Function IsHidden(ByVal vPres As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean
        ' A presentation opened without a window has a Windows count of 0, and that alone counts
        ' as hidden.
        Return vPres.Windows.Count = 0
    End Function

    Private Shared Function IsFinal(ByVal vPres As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean
        ' quick check to see if a file can be used with office interop.
        'if not, then assume its too problematic to automate
        If Not SafePPTCalls.CanAutomateDocument(vPres) Then
            ' A document that can't be automated is reported as final, so IsWritable returns False
            ' for it.
            Return True
        End If
        Return vPres.Final
    End Function

    Public Shared Function IsWritable(ByVal vPres As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean
        Try

            If vPres Is Nothing Then
                Throw New ApplicationException("No presentation was passed in.")
            End If

            'First make sure its not final
            If IsFinal(vPres) Then
                Return False
            Else
                Return True
            End If

        Catch ex As System.Exception
            Logger.LogError(ex)
            Return False
        End Try

    End Function

    Public Function MicrosoftTemplatesPath() As String
        Try
            Dim lPath As Object
            ' The fallback order is the user templates path, then AppData\Microsoft\Templates,
            ' then a Templates folder one level above the host application's path.
            lPath = UserTemplatesPath()

            ' in Office 16 the 'common templates' no longer contains the link to the default word template path - so we changed to using the
            ' built in path for the default word path
            If String.IsNullOrEmpty(lPath) Then
                lPath = Path.Combine(mDom.oDMVBLib.iFilelocations.AppDataLocation, "Microsoft\Templates")
            End If

            If Not DMVBLibB.iFile.PathIsValid(lPath) Then
                lPath = Path.Combine(DMVBLibB.iString.RaisePathLevel(mDom.HostApp.Path), "Templates")
            End If

            MicrosoftTemplatesPath = DMVBLibB.iFile.UseUNCs(lPath)
        Catch ex As Exception
            Logger.LogError(ex)
            ' The error is logged here and still rethrown to the caller.
            Throw
        End Try
    End Function

    Public Function BrowseAndOpenSharePointFiles(ByVal parentWindowHandle As IntPtr, ByVal fileExtFilter As String, ByVal defaultFilePath As String, _
        ByRef rOpenedFiles As Collection, ByRef rConflictFiles As Collection, ByRef rFailedFiles As Collection, _
        ByVal openDocumentOptions As DMDMSLib.OpenDocumentOptions, Optional ByVal vMultiSelect As Boolean = False) As Collection
        Dim lPath As String
        Dim lName As String
        Dim lWasOpened As Boolean
        Dim lHasConflict As Boolean
        Try
            Dim lFiles As IEnumerable(Of String) = DMVBLibB.iFile.GetOpenFilesFullNameForCloud(parentWindowHandle, defaultFilePath, fileExtFilter, vMultiSelect)
            ' With no selection the ByRef collections are left as the caller passed them.
            If lFiles Is Nothing Then
                Return Nothing
            End If

            ' The result collections are replaced only once files were picked.
            rOpenedFiles = New Collection
            rConflictFiles = New Collection
            rFailedFiles = New Collection
            Dim lPresentations As New Collection

            For Each lFileFullName As String In lFiles
                DMVBLibB.iString.SplitFileFullName(lFileFullName, lPath, lName)
                Dim lPres As Microsoft.Office.Interop.PowerPoint.Presentation
                lPres = GetPresB(lName, lPath, lFileFullName, openDocumentOptions, lWasOpened, lHasConflict, 0, "", "", 0, "")
                If lPres Is Nothing Then
                    rFailedFiles.Add(lFileFullName)
                Else
                    If lWasOpened Then
                        rOpenedFiles.Add(lFileFullName)
                    End If
                    If lHasConflict Then
                        rConflictFiles.Add(lFileFullName)
                    End If
                    ' Files that had a conflict are still returned when a presentation was
                    ' obtained for them.
                    lPresentations.Add(lPres)
                End If
                ' Only the local reference is dropped; the presentation stays in lPresentations.
                lPres = Nothing
            Next

            Return lPresentations
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function FindShapeInPresentation(ByVal vName As String, ByVal vPres As Microsoft.Office.Interop.PowerPoint.Presentation, _
        Optional ByRef rSlide As Microsoft.Office.Interop.PowerPoint.Slide = Nothing) As Microsoft.Office.Interop.PowerPoint.Shape
        Try
            ' The first match in slide order wins. rSlide is set only when a match is found.
            For Each lSlide As Microsoft.Office.Interop.PowerPoint.Slide In vPres.Slides
                Dim lShape As Microsoft.Office.Interop.PowerPoint.Shape = FindShapeInSlide(vName, lSlide)
                If lShape IsNot Nothing Then
                    rSlide = lSlide
                    Return lShape
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

    <DebuggerStepThrough()> _
    Public Shared Function IsReadOnlyFromServer(ByVal lPres As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean
        On Error GoTo trap
        ' CanCheckIn is called only for the error it may raise. A successful call, or an error
        ' with any other message, means not read-only.
        lPres.CanCheckIn()
        Return False
trap:
        Return Err.Description.Contains("Presentation cannot be modified")
    End Function

    Public Shared Function CanUseAsSourceBasedOnReadOnlyAndSavedState( _
   ByVal vPres As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean
        Try
            If IsReadOnlyFromServer(vPres) Then
                Return False
            End If
            ' A read-only file is still usable as a source when it has no unsaved changes.
            Return (Not FileIsReadOnly(vPres) OrElse vPres.Saved)
        Catch ex As Exception
            Logger.LogError(ex)
            ' On any error the presentation is treated as usable.
            Return True
        End Try
    End Function

    Public Sub EndUndo(ByVal vUndoText As String)
        Try
            mDom.Undo.EndUndo(vUndoText)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Public Sub BeginUndo()
        Try
            mDom.Undo.BeginUndo()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Public Shared Sub ClosePresentationIfHiddenAndIsntCurrentlyClosing(ByVal vPresentationToCloseName As String, ByVal vCurrentlyClosingPresentationName As String)
        ' The presentation that is already being closed is left alone, so it isn't closed a second
        ' time.
        If vCurrentlyClosingPresentationName <> vPresentationToCloseName Then
            ClosePresentationIfHidden(vPresentationToCloseName)
        End If
    End Sub

    Public Shared Function GetAllDocumentWindowsHandles(ByVal app As Microsoft.Office.Interop.PowerPoint.Application) As Generic.IList(Of IntPtr)
        Dim allOpenHandles As New Generic.List(Of IntPtr)
        For Each window As Microsoft.Office.Interop.PowerPoint.DocumentWindow In app.Windows
            Try
                ' Several document windows can share one frame window, so handles are
                ' de-duplicated.
                Dim lHND As IntPtr = UIExtensions.GetParentWindowWithClassName(New System.IntPtr(window.HWND), "PPTFrameClass")
                If Not lHND.Equals(IntPtr.Zero) Then
                    If Not allOpenHandles.Contains(lHND) Then allOpenHandles.Add(lHND)
                End If
            Catch ex As Exception
                ' A failing window is logged and skipped, and the other windows are still
                ' collected.
                Logger.LogError("Failed to get window handle for document window with caption:" & window.Caption)
                'this can occur in ms office objects for perfectly valid reasons.
            End Try
        Next
        Return allOpenHandles
    End Function


    ''' <summary>
    ''' The folder of the user's own Office templates (Office's Common\General UserTemplates
    ''' setting), "" when none is set.
    ''' </summary>
    Public Function UserTemplatesPath() As String
        Dim version As String = CStr(mDom.HostApp.Version)
        Return CStr(If(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Office\" & version & "\Common\General", "UserTemplates", ""), ""))
    End Function

    ''' <summary>
    ''' The presentation of that name: the one already open (rHasConflict when it was opened from
    ''' another file than vFullName), or the file opened as the options ask (rWasOpened); Nothing
    ''' when it can't be opened. The DMS arguments after these name no file for a path.
    ''' </summary>
    Public Function GetPresB(ByVal vName As String, ByVal vPath As String, ByVal vFullName As String, ByVal openDocumentOptions As DMDMSLib.OpenDocumentOptions,
                             ByRef rWasOpened As Boolean, ByRef rHasConflict As Boolean,
                             ByVal vFileID As Integer, ByVal vAltPath As String, ByVal vAltName As String, ByVal vLocateResult As Integer, ByVal vMRUNames As String) As Microsoft.Office.Interop.PowerPoint.Presentation
        rWasOpened = False
        rHasConflict = False
        If String.IsNullOrEmpty(vFullName) Then vFullName = DMVBLibB.iString.MakeFullName(vName, vPath)
        For Each lPres As Microsoft.Office.Interop.PowerPoint.Presentation In mDom.HostApp.Presentations
            If String.Equals(lPres.Name, vName, StringComparison.OrdinalIgnoreCase) Then
                rHasConflict = Not String.Equals(lPres.FullName, vFullName, StringComparison.OrdinalIgnoreCase)
                Return lPres
            End If
        Next
        Try
            Dim options = If(openDocumentOptions, New DMDMSLib.OpenDocumentOptions())
            Dim lOpened = mDom.HostApp.Presentations.Open(vFullName,
                ReadOnly:=If(options.IsReadOnly, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse),
                WithWindow:=If(options.IsVisible.GetValueOrDefault(True), Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse))
            rWasOpened = True
            Return lOpened
        Catch ex As Exception
            Logger.LogError("Failed to open " & vFullName, ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function FindShapeInSlide(ByVal vName As String, ByVal vSlide As Microsoft.Office.Interop.PowerPoint.Slide) As Microsoft.Office.Interop.PowerPoint.Shape
        For Each lShape As Microsoft.Office.Interop.PowerPoint.Shape In vSlide.Shapes
            If lShape.Name = vName Then Return lShape
        Next
        Return Nothing
    End Function

    Public Shared Function FileIsReadOnly(ByVal vPres As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean
        Return vPres.ReadOnly = Microsoft.Office.Core.MsoTriState.msoTrue
    End Function

    ''' <summary>
    ''' Closes the open presentation of that name when it has no window (the library opened it).
    ''' </summary>
    Public Shared Sub ClosePresentationIfHidden(ByVal vPresentationName As String)
        For Each lPres As Microsoft.Office.Interop.PowerPoint.Presentation In mDom.HostApp.Presentations
            If lPres.Name = vPresentationName Then
                If IsHidden(lPres) Then lPres.Close()
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' The slides selected in the presentation's window (its current slide when none is).
    ''' </summary>
    Public Function ActiveSlides(ByVal vPres As Microsoft.Office.Interop.PowerPoint.Presentation) As DMVBLibB.iCollection
        Dim result As New DMVBLibB.iCollection
        For Each window As Microsoft.Office.Interop.PowerPoint.DocumentWindow In vPres.Windows
            For Each slide As Microsoft.Office.Interop.PowerPoint.Slide In window.Selection.SlideRange
                result.Add(slide)
            Next
            Exit For
        Next
        Return result
    End Function
    ''' <summary>
    ''' While set, the add-in's presentation event handlers return at once (set around the
    ''' add-in's own opening and closing of presentations).
    ''' </summary>
    Public Shared Property SuspendEvents As Boolean

    ''' <summary>
    ''' The slide shown in the presentation's first window; Nothing without a presentation or window.
    ''' </summary>
    Public Shared Function ActiveSlide(ByVal vPres As Microsoft.Office.Interop.PowerPoint.Presentation) As Microsoft.Office.Interop.PowerPoint.Slide
        If vPres Is Nothing OrElse vPres.Windows.Count = 0 Then Return Nothing
        Return TryCast(vPres.Windows(1).View.Slide, Microsoft.Office.Interop.PowerPoint.Slide)
    End Function

    ''' <summary>
    ''' The open presentation with the given full name (or, for a bare name, that name), ignoring
    ''' case; Nothing when none is open.
    ''' </summary>
    Public Shared Function OpenedPresByFullName(ByVal vFullName As String) As Microsoft.Office.Interop.PowerPoint.Presentation
        For Each lPres As Microsoft.Office.Interop.PowerPoint.Presentation In mDom.HostApp.Presentations
            If String.Equals(lPres.FullName, vFullName, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(lPres.Name, vFullName, StringComparison.OrdinalIgnoreCase) Then Return lPres
        Next
        Return Nothing
    End Function

    Public Shared Function OpenedPres(ByVal vPresPath As String) As Microsoft.Office.Interop.PowerPoint.Presentation
        Return OpenedPresByFullName(vPresPath)
    End Function

    ''' <summary>
    ''' The presentation vFileName in vPath, as GetPres2 finds or opens it; rReadOnly tells whether
    ''' it is read-only, rWrongPath whether the open one of that name lies in another folder.
    ''' </summary>
    Public Function GetPres(ByVal vFileName As String, ByVal vPath As String, ByVal vOptions As DMDMSLib.OpenDocumentOptions, ByRef rReadOnly As Object, ByRef rWrongPath As Object) As Microsoft.Office.Interop.PowerPoint.Presentation
        Dim lOpened As Boolean, lConflict As Boolean, lErrorMessage As String = ""
        Dim lPres = GetPres2(vFileName, vPath, vOptions, lOpened, lConflict, lErrorMessage)
        If lPres Is Nothing AndAlso lErrorMessage <> "" Then Logger.LogError(lErrorMessage)
        rWrongPath = lConflict
        rReadOnly = lPres IsNot Nothing AndAlso lPres.ReadOnly = Microsoft.Office.Core.MsoTriState.msoTrue
        Return lPres
    End Function

    ''' <summary>
    ''' The presentation vFileName in vPath (or the full name vFileName): the open one of that full
    ''' name; else an open one of that name in another folder (rConflict); else the file, opened
    ''' read-only and with a window as vOptions say (rOpened). Nothing, with rErrorMessage, when it
    ''' can't be found or opened.
    ''' </summary>
    Public Function GetPres2(ByVal vFileName As String, ByVal vPath As String, ByVal vOptions As DMDMSLib.OpenDocumentOptions, ByRef rOpened As Boolean, ByRef rConflict As Boolean, ByRef rErrorMessage As String) As Microsoft.Office.Interop.PowerPoint.Presentation
        rOpened = False
        rConflict = False
        rErrorMessage = ""
        Try
            Dim lFullName As String = If(String.IsNullOrEmpty(vPath), vFileName, System.IO.Path.Combine(vPath, vFileName))
            Dim lPres = OpenedPresByFullName(lFullName)
            If lPres IsNot Nothing Then Return lPres
            lPres = OpenedPresByFullName(System.IO.Path.GetFileName(lFullName))
            If lPres IsNot Nothing Then
                rConflict = True
                Return lPres
            End If
            If Not System.IO.File.Exists(lFullName) Then
                rErrorMessage = "The presentation " & lFullName & " was not found."
                Return Nothing
            End If
            Dim lReadOnly As Boolean = vOptions IsNot Nothing AndAlso vOptions.IsReadOnly
            Dim lVisible As Boolean = vOptions Is Nothing OrElse Not vOptions.IsVisible.HasValue OrElse vOptions.IsVisible.Value
            lPres = mDom.HostApp.Presentations.Open(lFullName,
                                                    If(lReadOnly, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse),
                                                    Microsoft.Office.Core.MsoTriState.msoFalse,
                                                    If(lVisible, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse))
            rOpened = True
            Return lPres
        Catch ex As Exception
            rErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copying an Excel picture "as printed" needs an installed printer.
    ''' </summary>
    Public Function CanCopyXLPrinter() As Boolean
        Try
            Return System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count > 0
        Catch ex As Exception
            Logger.LogError(ex)
            Return False
        End Try
    End Function

End Class
End Namespace
