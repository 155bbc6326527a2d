Imports System.Text
Imports EvtaTra.Utilities

Imports C = DMVBLibB.iVBLibConst
Imports DMUtilities
Imports BelreVo.Utilities.Office.PowerPoint
Imports BelreVo.Utilities.Office
Imports EvtaTra.Models

Partial Public Class iApp
    ''' <summary>
    ''' A shape counts as a chart when it carries this tag key with this value; the value is
    ''' compared as text.
    ''' </summary>
    Public Shared ReadOnly HasChartTag As KeyValuePair(Of String, String) = New KeyValuePair(Of String, String)("HasChart", "True")

#Region " 'Only Has To Do With Call A Windows Application From Another "

    ''' <summary>
    ''' Return the handle to a window using another OLE Automation host (a VB Compatible Parent such as the Excel Application / PowerPoint Application / Outlook Application / Word Application Object or their children windows.)
    ''' </summary>
    ''' <param name="vApp">An object referencing an OLE Automation Server or one of it's children. (ex: Excel Workbook / PowerPoint Slide...)</param>
    ''' <returns>the OLE Automation Server's window handle. If the window is not found, zero is returned.</returns>
    Public Shared Function FindWindowByApp(vApp As Object) As IntPtr
        ' Matches on the exact caption only; if several windows share that caption, one of them is
        ' returned.
        Return Win.FindWindow(Nothing, iApp.GetAppFullTitle(vApp))
    End Function

    ''' <summary>
    ''' Does nothing when vApp is Nothing. When vReally is True, the window is forced to the
    ''' foreground by its handle. Otherwise AppActivate is tried by title, and its failure is logged
    ''' rather than thrown.
    ''' </summary>
    Public Shared Sub ActivateOffice(vReally As Boolean, vApp As Object)
        Dim strAppTitle As String
        Dim officeHWND As IntPtr

        If Not vApp Is Nothing Then
            strAppTitle = iApp.GetAppFullTitle(vApp)

            If vReally Then
                ' Get the window handle from the app title
                officeHWND = Win.FindWindow(Nothing, strAppTitle)

                ' Then force the window to the foreground
                Call iWinAPI.ReallySetForegroundWindow(officeHWND)
            Else
                Try
                    ' With no window handle, take a shot at setting AppActivate
                    AppActivate(strAppTitle)

                Catch ex As Exception
                    Logger.LogError($"could not acctivate office: {strAppTitle}. error: {ex.Message}")

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Valid test to make sure that we can access a presentation by 'name' (using the 'Presentations' property's "missing-item-ignore" feature). 
    ''' This way we know for sure that the 'vHostApp' does in fact host a presentation named 'presName'
    ''' </summary>
    ''' <param name="vHostApp"></param>
    ''' <param name="presName"></param>
    ''' <returns>A reference an existing presentation or abandons execution.</returns>
    <DebuggerStepThrough()>
    Public Shared Function TryGetPresentation(vHostApp As Object, ByVal presName As String) As Object
        Try
            ' Late-bound call. Any failure, such as no presentation with that name or an object
            ' without Presentations, yields Nothing.
            Return vHostApp.Presentations(presName)
        Catch vEx As Exception
            Logger.LogDebug("Failed to get presentation with name: " & presName)
            Return Nothing
        End Try
    End Function

#End Region

#Region " #FindWin32Window "

    ''' <summary>
    ''' Recursion depth and result count are shared across calls. Only one search may run at a time,
    ''' and a search must finish so the level returns to 0.
    ''' </summary>
    Private Shared hWndArrayLevel As Object
    Private Shared hWndArrayCount As Object

    ''' <summary>
    ''' Return a reference to an known window (does not need to be a VB Compatible Parent Window (ex: vba, vb, qbasic...)).
    ''' Use this function to get a Window by caption/classname
    ''' This function recursively calls itself
    ''' </summary>
    ''' <param name="hWndStart">This window should at least be the Desktop window</param>
    ''' <param name="WindowText">A title to look for. Empty is anything (ex: this window caption)</param>
    ''' <param name="Classname">A class name to look for. Empty is anything (ex: this window class)</param>
    ''' <param name="ID">A unique id that identifies the window (ex: this window process id)</param>
    ''' <param name="vHwndToExclude">A handle to exclude from the set of Windows Managed/Shared in 'hWndArray() As IntPtr'</param>
    ''' <returns>A reference to a window matching the paramters passed</returns>
    ''' <remarks> hWndArray parameter is used internally, do not change it's value</remarks>
    Private Shared Function FindWindowLike(ByRef hWndArray() As Object, ByVal hWndStart As Object, ByRef WindowText As String, ByRef Classname As String, ByRef ID As Object, Optional ByVal vHwndToExclude As Integer = 0, Optional ByVal vTopLevelOnly As Boolean = True) As Short

        Dim hWkNext As Object
        Dim sWindowText As String
        Dim sClassName As System.Text.StringBuilder
        Dim lWinID As Object
        Dim lResult As Object
        Dim sTemp As String

        ' Only the outermost call resets the count and the result array. Element 0 stays empty,
        ' and matches are stored from index 1 up to the returned count.
        If hWndArrayLevel = 0 Then
            hWndArrayCount = 0
            ReDim hWndArray(0)
            If hWndStart = 0 Then hWndStart = Win.GetDesktopWindow()

        End If

        ' Nested calls pass the default True, so once the level exceeds 1 nothing deeper is
        ' walked. At most, the start window's children and their children are searched.
        If vTopLevelOnly = False OrElse hWndArrayLevel <= 1 Then
            hWndArrayLevel = hWndArrayLevel + 1

            hWkNext = DMUtilities.Win.GetWindow(hWndStart, 5)  'to handle the Windows 8.1 issue where the comp is not found

            Do Until hWkNext = 0
                ' Nested calls pass 0 for vHwndToExclude, so the exclusion applies only to the
                ' start window's direct children.
                lResult = FindWindowLike(hWndArray, hWkNext, WindowText, Classname, ID, 0)
                sWindowText = iWinAPI.GetWindowCaption(hWkNext)
                sClassName = New System.Text.StringBuilder(" ", 255)
                sTemp = ""
                lResult = DMUtilities.Win.GetClassName(hWkNext, sClassName, 255)
                sTemp = sClassName.ToString.Trim

                '"Returns a handle of parent window for a child window."
                lResult = DMUtilities.Win.GetParent(hWkNext)
                ' Only windows with a parent get an ID. Others get DBNull and can never match a
                ' non-null ID.
                If lResult <> 0 Then
                    '"Returns the 32-bit value associated with a window."
                    lResult = DMUtilities.Win.GetWindowLongPtr(hWkNext, -12)

                    lWinID = CInt("&H" & Hex(lResult))
                Else
                    lWinID = DBNull.Value
                End If

                ' WindowText and Classname are Like patterns; for example, "*" matches any text.
                If sWindowText Like WindowText And sTemp Like Classname Then

                    ' A DBNull ID means a window matches on text and class alone.
                    If IsDBNull(ID) Then
                        If (vHwndToExclude = 0) Or (vHwndToExclude <> hWkNext) Then
                            hWndArrayCount = hWndArrayCount + 1
                            ReDim Preserve hWndArray(hWndArrayCount)
                            hWndArray(hWndArrayCount) = hWkNext
                        End If
                    ElseIf Not IsDBNull(lWinID) AndAlso CInt(lWinID) = CInt(ID) Then
                        If (vHwndToExclude = 0) Or (vHwndToExclude <> hWkNext) Then
                            iScreen.DMMsgBox("", "sWindowText: " & sWindowText)
                            hWndArrayCount = hWndArrayCount + 1
                            ReDim Preserve hWndArray(hWndArrayCount)
                            hWndArray(hWndArrayCount) = hWkNext
                        End If
                    End If
                End If
                hWkNext = DMUtilities.Win.GetWindow(hWkNext, 2) ' Go to the next window.

            Loop
            hWndArrayLevel = hWndArrayLevel - 1
            FindWindowLike = hWndArrayCount
        End If

    End Function

#End Region

    ''' <summary>
    ''' Determines if the passed shape has the HasChart Tag
    ''' </summary>
    ''' <param name="vShape">The shape to check</param>
    ''' <remarks>
    ''' This function will not throw an error if the vshape is nothing. 
    ''' Therefore is can be used in chained checks (happy thoughts)
    ''' </remarks>
    Public Shared Function IsTaggedAsChart(vShape As Object) As Boolean
        Try
            ' A Nothing shape gives Nothing, which CStr turns into an empty string, so the result
            ' is False without an exception.
            Return CStr(vShape?.Tags(HasChartTag.Key)) = HasChartTag.Value
        Catch e As Exception
            Logger.LogError(e)
            Return False
        End Try
    End Function

    Public Shared Function ShapeType(ByVal vShape As Object, Optional ByVal vDoubleCheckEmbXLS As Boolean = False, Optional ByVal vCloseAfterDoubleCheck As Boolean = True) As Integer
        ' Returns the linked-item type as its integer value.
        Dim eLinkedItemTypeInfo = PowerPointLinkedItemSelection.GetLinkedItemTypeinfo(vShape)
        Return CInt(eLinkedItemTypeInfo.Type)
    End Function



    ''' <summary>
    ''' The title of the application's main window ("Book1 - Excel" ...), "" when it gives none.
    ''' </summary>
    Public Shared Function GetAppFullTitle(vApp As Object) As String
        Try
            Return CStr(vApp.Caption)
        Catch ex As Exception
            Logger.LogError(ex)
            Return ""
        End Try
    End Function
End Class
