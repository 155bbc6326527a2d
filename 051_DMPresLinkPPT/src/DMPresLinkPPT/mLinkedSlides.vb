Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Namespace DMPresLinkPPT

''' <summary>
''' The linked slides window's list: the columns its code reads, the link type of a row that can be
''' updated, and the tag that numbers the slides before a source is edited.
''' </summary>
Public Module mPublicVariables
    Public Const plLinkedSlideName As Integer = 2
    Public Const plAllLinks As Integer = 3
    Public Const plLink As Integer = 4
    Public Const gplLinkTypePrimary As Integer = 0
    Public Const gSlideTagName As String = mConst.dmTagPPTTempTag
End Module

''' <summary>
''' The linked slides window's log, which its steps append to.
''' </summary>
Public Module mPresLink
    Public ReadOnly gLog As New StrongBox(Of StringBuilder)(New StringBuilder)
End Module

''' <summary>
''' Linked slides: slides inserted from a source presentation that keep their link in the
''' SlideSourceFile (the source file's XML), SlideIDOfSource and SlideIndexOfSource tags. They are
''' listed with their source, updated from it (the source slide inserted again in their place) and
''' unlinked.
''' </summary>
Public Module mLinkedSlides

    Private Const c_Deleted As String = "<Deleted>"

    Public ReadOnly Property gPPT As PowerPoint.Application
        Get
            Return HostApp
        End Get
    End Property

    ''' <summary>
    ''' One row per linked slide of vPres: its number, the source file, the source slide's name
    ''' ("&lt;Deleted&gt;" when the source has it no more), its state, the source's full name, the
    ''' source slide's ID and index and the slide's title. With vAddColumns the columns are made
    ''' first. A row whose source slide is found can be updated (gplLinkTypePrimary).
    ''' </summary>
    Public Sub DM0025GetLinkedSlides(vPres As PowerPoint.Presentation, vList As ListView, vAddColumns As Boolean)
        If vAddColumns Then
            vList.Columns.Clear()
            vList.Columns.Add("SlidesCol", "Slide")
            vList.Columns.Add("Column1", "Source")
            vList.Columns.Add("LinksCol", "Source Slide")
            vList.Columns.Add("StateCol", "State")
            vList.Columns.Add("LinkCol", "Link")
            vList.Columns.Add("IDCol", "Source ID")
            vList.Columns.Add("IndexCol", "Source Index")
            vList.Columns.Add("LinkedToCol", "Linked To")
        End If
        vList.Items.Clear()
        vList.Tag = vPres
        For Each slide As PowerPoint.Slide In vPres.Slides
            If Not IsSlideLinked(slide) Then Continue For
            Dim item As New ListViewItem(CStr(slide.SlideIndex))
            For i = 1 To 7
                item.SubItems.Add("")
            Next
            FillRow(item, slide)
            vList.Items.Add(item)
        Next
    End Sub

    Private Sub FillRow(vItem As ListViewItem, vSlide As PowerPoint.Slide)
        Dim slideID, slideIndex As Integer, xml As String = ""
        GetSlideUpdateTags(vSlide, slideID, xml, slideIndex)
        Dim source = SourceFullName(xml)
        Dim sourceSlideName = c_Deleted
        WithSourcePresentation(source, Sub(vSource)
                                           Dim sourceSlide = FindSourceSlide(vSource, slideID)
                                           If sourceSlide IsNot Nothing Then sourceSlideName = sourceSlide.Name
                                       End Sub)
        vItem.Tag = vSlide
        vItem.Text = CStr(vSlide.SlideIndex)
        vItem.SubItems(1).Text = Path.GetFileName(source) & ", " & slideIndex
        vItem.SubItems(plLinkedSlideName).Text = sourceSlideName
        vItem.SubItems(plAllLinks).Text = If(sourceSlideName = c_Deleted, "Deleted", "")
        vItem.SubItems(plLink).Text = source
        vItem.SubItems(5).Text = CStr(slideID)
        vItem.SubItems(6).Text = CStr(slideIndex)
        vItem.SubItems(7).Text = If(oDMPPTLib.iSlide.SlideTitle(vSlide), "")
        vItem.StateImageIndex = If(sourceSlideName = c_Deleted, -1, gplLinkTypePrimary)
    End Sub

    Private Function SourceFullName(vSrcFileXML As String) As String
        Dim srcFile As New DMVBLibB.iSrcFileLinkedSlide
        srcFile.LoadXML(vSrcFileXML)
        Return srcFile.FullName
    End Function

    ''' <summary>
    ''' Runs vAction on the source presentation: the open one of that name, else the file opened
    ''' read only without a window and closed after; Nothing when the file is not there.
    ''' </summary>
    Private Sub WithSourcePresentation(vFullName As String, vAction As Action(Of PowerPoint.Presentation))
        Dim source = OpenPresentation(vFullName)
        If source Is Nothing AndAlso File.Exists(vFullName) Then
            source = HostApp.Presentations.Open(vFullName, MsoTriState.msoTrue, MsoTriState.msoFalse, MsoTriState.msoFalse)
            Try
                vAction(source)
            Finally
                source.Close()
            End Try
        Else
            vAction(source)
        End If
    End Sub

    Private Function OpenPresentation(vFullName As String) As PowerPoint.Presentation
        For Each pres As PowerPoint.Presentation In HostApp.Presentations
            If String.Equals(pres.FullName, vFullName, StringComparison.OrdinalIgnoreCase) Then Return pres
        Next
        Return Nothing
    End Function

    Private Function FindSourceSlide(vSource As PowerPoint.Presentation, vSlideID As Integer) As PowerPoint.Slide
        If vSource Is Nothing Then Return Nothing
        Try
            Return vSource.Slides.FindBySlideID(vSlideID)
        Catch ex As Runtime.InteropServices.COMException
            Return Nothing
        End Try
    End Function

    Private Function SelectedRows(vList As ListView) As IEnumerable(Of ListViewItem)
        Return vList.SelectedItems.Cast(Of ListViewItem)()
    End Function

    Public Function CanView(vList As ListView) As Boolean
        Return SelectedRows(vList).Any(Function(item) File.Exists(item.SubItems(plLink).Text))
    End Function

    Public Function CanEdit(vList As ListView) As Boolean
        Return CanView(vList)
    End Function

    ''' <summary>
    ''' Whether a selected slide can be updated: its source slide is found.
    ''' </summary>
    Public Function OutOfDate(vList As ListView) As Boolean
        Return SelectedRows(vList).Any(Function(item) item.StateImageIndex = gplLinkTypePrimary)
    End Function

    Public Function CanUnlink(vList As ListView) As Boolean
        Return vList.SelectedItems.Count > 0
    End Function

    Public Sub SelectAllLinks(vList As ListView)
        For Each item As ListViewItem In vList.Items
            item.Selected = True
        Next
    End Sub

    ''' <summary>
    ''' Each selected slide (every slide without vSelectedOnly) whose source slide is found is
    ''' replaced by that slide inserted again from the source file, keeping its link. No sheet
    ''' canvas is made here, so rSheetCanvasName stays empty.
    ''' </summary>
    Public Sub UpdateLinkedSlides(vList As ListView, ByRef rSheetCanvasName As String, vSelectedOnly As Boolean)
        rSheetCanvasName = ""
        Dim rows = If(vSelectedOnly, SelectedRows(vList), vList.Items.Cast(Of ListViewItem)()).ToList()
        For Each item In rows
            Dim slide As PowerPoint.Slide = item.Tag
            Dim slideID, slideIndex As Integer, xml As String = ""
            GetSlideUpdateTags(slide, slideID, xml, slideIndex)
            Dim source = SourceFullName(xml)
            WithSourcePresentation(source, Sub(vSource)
                                               Dim sourceSlide = FindSourceSlide(vSource, slideID)
                                               If sourceSlide Is Nothing Then Exit Sub
                                               Dim pres As PowerPoint.Presentation = vList.Tag
                                               Dim at = slide.SlideIndex
                                               If pres.Slides.InsertFromFile(source, at, sourceSlide.SlideIndex, sourceSlide.SlideIndex) <= 0 Then Exit Sub
                                               Dim updated = pres.Slides(at + 1)
                                               updated.Tags.Add(mConst.dmTagPPTSlideSrcFile, xml)
                                               updated.Tags.Add(mConst.dmTagPPTSlideSrcSlideID, CStr(sourceSlide.SlideID))
                                               updated.Tags.Add(mConst.dmTagPPTSlideSrcSlideIndex, CStr(sourceSlide.SlideIndex))
                                               slide.Delete()
                                               slide = updated
                                           End Sub)
            FillRow(item, slide)
        Next
    End Sub

    ''' <summary>
    ''' The selected slides lose their link tags and leave the list.
    ''' </summary>
    Public Sub UnlinkPPTSlides(vList As ListView)
        For Each item In SelectedRows(vList).ToList()
            Dim slide As PowerPoint.Slide = item.Tag
            slide.Tags.Delete(mConst.dmTagPPTSlideSrcFile)
            slide.Tags.Delete(mConst.dmTagPPTSlideSrcSlideID)
            slide.Tags.Delete(mConst.dmTagPPTSlideSrcSlideIndex)
            vList.Items.Remove(item)
        Next
    End Sub

    ''' <summary>
    ''' A row's link: its source file.
    ''' </summary>
    Public Function DM0027GetLink(vLink As String) As DMUtilities.Data_Link
        Return New DMUtilities.Data_Link With {.mSourceFileName = vLink}
    End Function

    ''' <summary>
    ''' Opens a source presentation in PowerPoint (the open one stays as it is).
    ''' </summary>
    Public Sub FileOpenDoLP(vFileName As String)
        If OpenPresentation(vFileName) Is Nothing Then HostApp.Presentations.Open(vFileName)
    End Sub

    ''' <summary>
    ''' Opens a source workbook in the Excel that runs (started when none runs).
    ''' </summary>
    Public Sub FileOpenDoLE(vFileName As String)
        Dim lError As Boolean
        Dim xl As Object = If(GetOpenXL(lError), CreateObject("Excel.Application"))
        xl.Workbooks.Open(vFileName)
        xl.Visible = True
    End Sub

    ''' <summary>
    ''' Sorts a link's sources: those that are there go to the links to update, the others to the
    ''' links to unlink.
    ''' </summary>
    Public Sub DMLinkIDHelper(vLink As String, ByRef rScan As DMVBLibB.LinkScanInfo)
        If File.Exists(vLink) Then rScan.mArrayUpdateLink.Add(vLink) Else rScan.mArrayUnlink.Add(vLink)
    End Sub

    ''' <summary>
    ''' Leaves each source slide once in the list.
    ''' </summary>
    Public Sub DMUniqueSourceSlideID(ByRef rList As ArrayList, vListType As Integer)
        rList = New ArrayList(rList.Cast(Of Object)().Distinct().ToList())
    End Sub

End Module
End Namespace

Namespace DMVBLibB
    ''' <summary>
    ''' A link's sources sorted by what is to be done with them.
    ''' </summary>
    Public Class LinkScanInfo
        Public mArrayUnlink As New ArrayList
        Public mArrayUpdateLink As New ArrayList
        Public mArrayNoUnlInP As New ArrayList
    End Class

    Public Module mArrays
        ''' <summary>
        ''' The items of both lists, each once.
        ''' </summary>
        Public Function ArrayUnion(vFirst As ArrayList, vSecond As ArrayList) As ArrayList
            Return New ArrayList(vFirst.Cast(Of Object)().Union(vSecond.Cast(Of Object)()).ToList())
        End Function

        ''' <summary>
        ''' The items of the first list that the second does not hold.
        ''' </summary>
        Public Function ArrayMinus(vFirst As ArrayList, vSecond As ArrayList) As ArrayList
            Return New ArrayList(vFirst.Cast(Of Object)().Except(vSecond.Cast(Of Object)()).ToList())
        End Function
    End Module
End Namespace

Namespace DMUtilities
    ''' <summary>
    ''' A link as the linked slides window reads it: its source file.
    ''' </summary>
    Public Class Data_Link
        Public mSourceFileName As String
    End Class
End Namespace

Namespace DMPPTLib_NET
    ''' <summary>
    ''' PowerPoint's sheet canvases, by name, which the linked slides window looks up after an
    ''' update. What a sheet canvas is and what makes one is in no file of this checkout: none is
    ''' made, so a lookup finds none.
    ''' </summary>
    Public Class iPPTSheetCanvas
        Public ReadOnly ClassCanvases As New Collection
    End Class

    Public Class iPPTSheetCanvases
        Public Function Item(vName As String) As iPPTSheetCanvas
            Return Nothing
        End Function
    End Class

    Public Class iPPTAppEvents
        Public ReadOnly SheetCanvases As New iPPTSheetCanvases
    End Class

    Public Module mExternalGlobals
        Public ReadOnly gPPTAppEvents As New iPPTAppEvents
    End Module
End Namespace
