' Lists the linked slides of a presentation, marks deleted links, summarises link status, and
' enables toolbar actions that edit, view, unlink or update the selected links. The constructor
' only stores the presentation; WindowLoaded then fills the list through DM0025GetLinkedSlides,
' and LinkedSlidesCount rewrites the all-links column for multi-link rows. gEvents stays False
' until WindowContentRendered, so selection changes and mouse moves are ignored until the window
' has rendered. After each toolbar action that changes links, QAlstMain_Change recomputes which
' buttons are enabled from the current selection.
Imports DMPPTLib
Imports DMVBLibB
Imports DMPPTLib_NET.mPublicPPTFunctions_NET
Imports Microsoft.Office.Interop.PowerPoint
Imports System.IO
Imports DMLinkLib_NET.Links.Factory
Imports DMLinkLib_NET.Links
Imports DMUtilities_NET
Imports System.Text
Imports System.Windows.Input
Imports DMInterfaces
Namespace DMPresLinkPPT
Class fPPTLinkedSlides


#Region " Global Variables "
    'If the user has selected cancel from this window.
    Public Cancelled As Boolean
    ''' <summary>
    ''' Set once by the constructor through Init; the methods that walk slides or fetch linked
    ''' slides all read this presentation.
    ''' </summary>
    Private gPres As Presentation
    'Events flag
    Private gEvents As Boolean
#End Region

    ''' <summary>
    ''' Remembers the row the tooltip was last handled for, so mouse moves within the same row, or
    ''' repeated moves over empty space, skip the rebuild.
    ''' </summary>
    Private _lastListItemWithTooltipShown As System.Windows.Forms.ListViewItem = Nothing
    ''' <summary>
    ''' Shared, so one ToolTip instance serves every window of this class.
    ''' </summary>
    Private Shared _listItemToolTip As New System.Windows.Forms.ToolTip()

    Private Sub WindowInit()

        Dim I As Integer, objItem As System.Windows.Forms.ListViewItem

        'Don't really need this form anymore.  Just use it to
        'pick up the image paths.

        Me.QAlstMain.BeginUpdate()

        ' Fills QAlstMain with one row per linked slide; the loop below and LinkedSlidesCount read
        ' subitems by the column constants in mPublicVariables, so those constants must match what
        ' this call writes.
        DM0025GetLinkedSlides(gPres, Me.QAlstMain, True)

        For I = 0 To Me.QAlstMain.Items.Count - 1

            objItem = Me.QAlstMain.Items.Item(I)

            ' The comparison is exact and case-sensitive, so only rows whose linked slide name is
            ' literally <Deleted> turn red.
            If objItem.SubItems(mPublicVariables.plLinkedSlideName).Text = "<Deleted>" Then

                objItem.BackColor = System.Drawing.Color.Red
            End If

        Next I

        Me.QAlstMain.EndUpdate()
        ' Runs after EndUpdate, so the status text it writes goes into rows that are already
        ' filled.
        LinkedSlidesCount()

    End Sub
    ''' <summary>
    ''' Counts updatable links as distinct linked slide names among primary-type rows and every
    ''' other row as locked, builds padded summary strings from those counts, then rescans rows
    ''' whose all-links column reads PlaceHolder and replaces that text with an out-of-date or
    ''' deleted status.
    ''' </summary>
    Private Sub LinkedSlidesCount()
        Dim I As Integer
        Dim l As Integer = 0
        Dim u As Integer = 0
        Dim uSlides As New System.Collections.ArrayList
        Dim objItem As System.Windows.Forms.ListViewItem
        Dim uString As String
        Dim lString As String
        Dim AllLinksStr As String
        Dim tempL As Integer, c As Integer
        Dim lCol As System.Windows.Forms.ColumnHeader
        Dim uCol As System.Windows.Forms.ColumnHeader
        Dim strCol As System.Windows.Forms.ColumnHeader

        Dim mString As String
        Dim sLink As String
        Dim NeedUpdateSlides As Integer
        Dim NeedUnlinkSlides As Integer
        Dim NeedUnlinkSubLevel As Object
        Dim temp As Integer = 0

        'DM202512

        For I = 0 To Me.QAlstMain.Items.Count - 1

            objItem = Me.QAlstMain.Items.Item(I)

            'Get the right link type.
            If objItem.StateImageIndex = mPublicVariables.gplLinkTypePrimary Then
                ' Several rows can name the same linked slide, and the ArrayList makes each name
                ' count once. Example: primary rows naming S1, S1 and S2 give u = 2.
                If Not uSlides.Contains(objItem.SubItems(mPublicVariables.plLinkedSlideName).Text) Then
                    u = u + 1
                    uSlides.Add(objItem.SubItems(mPublicVariables.plLinkedSlideName).Text)
                End If
            Else
                ' Every non-primary row adds one, with no deduplication.
                l = l + 1
            End If

        Next I
        lCol = Me.QAlstMain.Columns("LinksCol")
        uCol = Me.QAlstMain.Columns("SlidesCol")
        strCol = Me.QAlstMain.Columns("Column1")
        uString = "Updatable Links"
        lString = "Locked Links"
        'Make sure strings are long enough for the
        'column width...
        c = lCol.Text.Length + 1
        ' tempL is the label length plus the header length plus one, so the padding below adds
        ' lCol.Text.Length + 1 spaces. Example: a five-character header gives six spaces before
        ' the count.
        tempL = (lString & Space(c)).Length
        If l = 1 Then
            lString = RTrim(lString & Space(tempL - lString.Length) & System.Convert.ToString(l) & " Link")
        Else
            lString = RTrim(lString & Space(tempL - lString.Length) & System.Convert.ToString(l) & " Links")
        End If
        ' Pads by five fewer spaces than the header's length; Space rejects a negative count, so
        ' this needs a header of at least five characters.
        c = uCol.Text.Length - 5
        If u = 1 Then
            uString = RTrim(uString & Space(c) & System.Convert.ToString(u) & " Link")
        Else
            uString = RTrim(uString & Space(c) & System.Convert.ToString(u) & " Links")
        End If


        For I = 0 To Me.QAlstMain.Items.Count - 1
            objItem = Me.QAlstMain.Items.Item(I)
            'Set the link code
            'DM0060
            sLink = objItem.SubItems(mPublicVariables.plLink).Text
            ' Only rows carrying the PlaceHolder marker are rescanned; other rows keep the text
            ' DM0025GetLinkedSlides gave them.
            If objItem.SubItems(mPublicVariables.plAllLinks).Text = "PlaceHolder" Then 'there are more than one links 
                Dim scanRetVal As New DMVBLibB.LinkScanInfo
                Dim arrayNoLock As New ArrayList
                Dim arrayUpdateLink As New ArrayList
                Dim arrayUnlink As New ArrayList
                Dim arrayUpdateSlide As New ArrayList
                Call DMLinkIDHelper(sLink, scanRetVal)
                NeedUpdateSlides = 0
                NeedUnlinkSlides = 0

                AllLinksStr = sLink
                ' Slides needing unlink are the union of the unlink and update-link lists minus
                ' mArrayNoUnlInP; the sub-level set is mArrayNoUnlInP minus the unlink list, and
                ' it is removed from the update-link list to get the slides needing update.
                arrayNoLock = DMVBLibB.ArrayUnion(scanRetVal.mArrayUnlink, scanRetVal.mArrayUpdateLink)
                arrayUnlink = DMVBLibB.ArrayMinus(arrayNoLock, scanRetVal.mArrayNoUnlInP)
                NeedUnlinkSubLevel = DMVBLibB.ArrayMinus(scanRetVal.mArrayNoUnlInP, scanRetVal.mArrayUnlink)


                Call DMUniqueSourceSlideID(arrayUnlink, 1)

                arrayUpdateSlide = DMVBLibB.ArrayMinus(scanRetVal.mArrayUpdateLink, NeedUnlinkSubLevel)
                Call DMUniqueSourceSlideID(arrayUpdateSlide, 2)
                ' Both counters were reset to zero above for this row, so the first branch runs
                ' and each count equals the size of its array.
                If NeedUpdateSlides = 0 Then
                    NeedUpdateSlides = arrayUpdateSlide.Count
                Else
                    NeedUpdateSlides = NeedUpdateSlides + arrayUpdateSlide.Count
                End If
                NeedUnlinkSlides = NeedUnlinkSlides + arrayUnlink.Count

                ' Example: 3 slides to update and none to unlink show Out-of-date: 3  more slides;
                ' updates plus any unlinks show Out-of-date and Deleted; no updates show the
                ' padded Deleted text, even when the unlink count is also zero.
                If ((NeedUpdateSlides > 0) And (NeedUnlinkSlides = 0)) Then
                    objItem.SubItems(mPublicVariables.plAllLinks).Text = "Out-of-date: " & CStr(NeedUpdateSlides) & "  more slides"
                ElseIf ((NeedUpdateSlides > 0) And (NeedUnlinkSlides > 0)) Then
                    objItem.SubItems(mPublicVariables.plAllLinks).Text = "Out-of-date and Deleted"
                Else
                    objItem.SubItems(mPublicVariables.plAllLinks).Text = "                  Deleted"

                End If
            End If
        Next I


    End Sub
    ''' <summary>
    ''' Fills the list before applying the colours.
    ''' </summary>
    Private Sub WindowLoaded()
        WindowInit()
        Me.UpdateGUIColors()
    End Sub

    ''' <summary>
    ''' Events are enabled only once the content has rendered, and the direct call then sets the
    ''' toolbar buttons for the current selection.
    ''' </summary>
    Private Sub WindowContentRendered(ByVal sender As Object, ByVal e As System.EventArgs)
        gEvents = True
        QAlstMain_Change()
    End Sub


    ''' <summary>
    ''' The owner handle goes to the base window; InitializeComponent runs before Init so the named
    ''' controls exist when the window loads.
    ''' </summary>
    Public Sub New(vOwnerHandler As IntPtr, vPres As Presentation)
        MyBase.New(vOwnerHandler)

        InitializeComponent()

        Call Init(vPres)
    End Sub

    Private Sub Init(vPres As Presentation)
        gPres = vPres
    End Sub

#Region " Event Handlers "
    ''' <summary>
    ''' The optional parameters let toolbar methods call this directly after changing links; it does
    ''' nothing until WindowContentRendered sets gEvents.
    ''' </summary>
    Private Sub QAlstMain_Change(Optional ByVal sender As Object = Nothing, Optional ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs = Nothing)
        If Not gEvents Then Exit Sub
        'Get current status of selected items
        Me.QAbtnView.IsEnabled = CanView(Me.QAlstMain)
        Me.QAbtnEdit.IsEnabled = CanEdit(Me.QAlstMain)
        Me.QAbtnUpdateEntire.IsEnabled = OutOfDate(Me.QAlstMain)
        Me.QAbtnUnlink.IsEnabled = CanUnlink(Me.QAlstMain)
    End Sub

    'tooltip
    Private Sub OnQAlstMainMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        'ToolTip
        If Not gEvents Then Exit Sub



        ' ======================================================================
        ' Get item under the mouse cursor
        ' ======================================================================

        ' See which item the mouse is over.

        Dim item As System.Windows.Forms.ListViewItem = Me.QAlstMain.GetItemAt(e.X, e.Y)

        ' Make sure the item changed.
        If item Is _lastListItemWithTooltipShown Then Return

        ' Remember the new item.
        _lastListItemWithTooltipShown = item


        'make sure item is not null
        If item Is Nothing Then Return


        ' ======================================================================
        ' Show tooltip with link info for the specified listview item
        ' ======================================================================


        ' Construct the string to display.
        Dim infoCol As Integer = 7
        ' GetToolTip returns the text currently assigned to the list control, and that text is
        ' compared with info below.
        Dim tooltip As String = _listItemToolTip.GetToolTip(Me.QAlstMain)
        ' Subitem 7 holds the linked-to text and subitem 1 the source slide text, so every row
        ' needs at least eight subitems or indexing fails.
        Dim info As String = "Linked To:" + item.SubItems(infoCol).Text
        ' displaying column 2 from source slide text column
        infoCol = 1
        Dim sourceslideinfo As String = "Source:" + item.SubItems(infoCol).Text

        ' See if we have a tooltip.
        If (tooltip IsNot Nothing) AndAlso (tooltip = info) Then Return

        ' Show the new tooltip.
        _listItemToolTip.SetToolTip(Me.QAlstMain, info + ControlChars.Lf + sourceslideinfo)
    End Sub

    ''' <summary>
    ''' Only hides the window and changes no links.
    ''' </summary>
    Private Sub QAbtnClose_Click()

        Me.Hide()
    End Sub

    Private Sub QAbtnEdit_Click()
        EditLink()
    End Sub

    Private Sub QAbtnSelectAll_Click()
        DoSelectAllLinks()
    End Sub

    Private Sub QAbtnUnlink_Click()
        UnlinkSlides()
    End Sub

    Private Sub QAbtnUpdateEntire_Click()
        UpdateEntireSlides()
    End Sub
    Private Sub QAbtnView_Click()
        ViewLink()
    End Sub

#End Region

#Region " Toolbar Buttons "
    Private Sub DoSelectAllLinks()

        SelectAllLinks(Me.QAlstMain)
        'Redo this in case we selected all and there are
        'none that are applicable.
        QAlstMain_Change()

    End Sub

    ''' <summary>
    ''' Uses only the first selected row, so at least one row must be selected. Before opening the
    ''' link's source file, it tags every slide of the presentation with its zero-based index under
    ''' gSlideTagName and sets Cancelled.
    ''' </summary>
    Private Sub EditLink()


        Dim strLink As String
        Dim I As Integer


        'Grab the controls link- it may be a multilevel link
        'So isolate the base link
        strLink = Me.QAlstMain.SelectedItems(0).SubItems(mPublicVariables.plLink).Text

        Dim objLink As DMUtilities.Data_Link
        objLink = DM0027GetLink(strLink)

        ' Slides is one-based, so Item(I + 1) tags slide 1 with 0, slide 2 with 1, and so on.
        For I = 0 To gPres.Slides.Count - 1

            gPres.Slides.Item(I + 1).Tags.Add(mPublicVariables.gSlideTagName, CStr(I))

        Next I

        Me.Cancelled = True

        FileOpenDoLP(objLink.mSourceFileName) 'BR02172

    End Sub


    Private Sub ViewLink()


        Dim strLink As String


        'Get the selected items link code- might be multilevel
        strLink = Me.QAlstMain.SelectedItems(0).SubItems(mPublicVariables.plLink).Text

        ' GetExtension includes the dot and the comparison is case-sensitive, so only a lower-case
        ' .xls link goes to FileOpenDoLE; .doc and every other extension go to FileOpenDoLP.
        If System.IO.Path.GetExtension(strLink) = ".doc" Then
            FileOpenDoLP(strLink)
        ElseIf System.IO.Path.GetExtension(strLink) = ".xls" Then
            FileOpenDoLE(strLink)
        Else
            FileOpenDoLP(strLink)
        End If

    End Sub


    Private Sub UnlinkSlides()


        Dim logText As System.Text.StringBuilder

        ' The log is read, appended and written back through Value both before and after
        ' unlinking, so the start and end lines bracket whatever is logged during the unlink.
        logText = mPresLink.gLog.Value

        logText.AppendLine("Menu - PPT Links Manager: Break link process.")

        mPresLink.gLog.Value = logText

        UnlinkPPTSlides(Me.QAlstMain)

        logText = mPresLink.gLog.Value
        logText.AppendLine("Menu - PPT Links Manager: Break link process complete")
        mPresLink.gLog.Value = logText

        'Redo this in case we selected all and there are
        'none that are applicable.
        QAlstMain_Change()


    End Sub


    Private Sub UpdateEntireSlides()

        Dim SheetCanvasName As String
        Dim SheetCanvas As DMPPTLib_NET.iPPTSheetCanvas

        UpdateLinkedSlides(Me.QAlstMain, SheetCanvasName, True)

        ' When the named sheet canvas exists and holds at least one class canvas, the first shape
        ' of the currently selected slide range is deleted.
        SheetCanvas = DMPPTLib_NET.mExternalGlobals.gPPTAppEvents.SheetCanvases.Item(SheetCanvasName)
        If Not SheetCanvas Is Nothing Then
            If SheetCanvas.ClassCanvases.Count > 0 Then
                gPPT.ActiveWindow.Selection.SlideRange.Shapes.Item(1).Delete()
            End If
        End If

        'Redo this in case we selected all and there are
        'none that are applicable.
        QAlstMain_Change()

    End Sub

#End Region

End Class
End Namespace
