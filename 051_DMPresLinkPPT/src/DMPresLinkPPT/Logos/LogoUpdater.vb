' Replaces picture shapes tagged with a reference name by a freshly fetched logo whenever the
' reference's current value differs from the shape's stored ticker tag. A first pass over the
' given shapes fills _referencesToUpdateShapes with one new value per reference name. A second
' pass searches for that value, downloads the top logo and hands the bytes to ReplaceLogo, which
' does the PowerPoint work in a posted delegate and records a task. The public methods wait for
' all those tasks and then report success only when ReferenceErrors is empty.
Imports System.Threading
Imports Microsoft.Office.Interop
Imports BelreVo.Office.Productivity.Core.Clients.Logos
Imports EvtaTra.Utilities
Imports BelreVo.Utilities.Office
Imports BelreVo.Utilities.Atlas
Imports Logger = EvtaTra.Utilities.Logger

Namespace DMPresLinkPPT.Logos
Public Class LogoUpdater

    ''' <summary>
    ''' Holds reference names that were unknown, found no logo, or failed to download or replace. It
    ''' is never cleared here, so errors build up across calls on the same instance.
    ''' </summary>
    Private _ReferenceErrors As New HashSet(Of String)
    ''' <summary>
    ''' Maps a reference name to its new value and is rebuilt at the start of each public update
    ''' call.
    ''' </summary>
    Private _referencesToUpdateShapes As New Dictionary(Of String, String)
    ''' <summary>
    ''' Holds one task per posted replacement; the list is awaited and cleared at the end of each
    ''' public update call.
    ''' </summary>
    Private ReadOnly _pendingReplacements As New List(Of Task)
    Private ReadOnly _refManager As ReferenceManagerWrapper.IReferenceManagerWrapper = ReferenceManagerWrapper.ReferenceManager.GetSingleton()
    Private ReadOnly _logoSearcher As New LogoSearchProvider()
    Private ReadOnly _logoService As New LogoServiceConnector()

    Public Shared TickerTag As String = "Ticker"
    Public Shared DMRefNameTag As String = "DMRefName"
    Public Shared MaxLogoSize As Integer = 800

    Public Sub New()
        MainThread.InitializeIfNotReady()
    End Sub

    Public ReadOnly Property ReferenceErrors As HashSet(Of String)
        Get
            Return _ReferenceErrors
        End Get
    End Property

    Public Async Function UpdateLogosInSlides(slides As PowerPoint.Slides) As Task(Of Boolean)
        _referencesToUpdateShapes.Clear()
        For Each slide As PowerPoint.Slide In slides
            DetermineReferencesToUpdateShapes(slide.Shapes)
        Next

        ' All slides are scanned first, so the map is complete before any replacement starts.
        For Each slide As PowerPoint.Slide In slides
            For Each shape As PowerPoint.Shape In slide.Shapes.Range()
                Await UpdateLogo(shape)
            Next
        Next
        ' ReplaceLogo only queues its work, so every queued replacement must finish before
        ' ReferenceErrors is read.
        Await Task.WhenAll(_pendingReplacements)
        _pendingReplacements.Clear()
        Return ReferenceErrors.Count = 0
    End Function

    Public Async Function UpdateLogos(shapes As PowerPoint.ShapeRange) As Task(Of Boolean)
        _referencesToUpdateShapes.Clear()
        DetermineReferencesToUpdateShapes(shapes)
        For Each shape As PowerPoint.Shape In shapes
            Await UpdateLogo(shape)
        Next
        Await Task.WhenAll(_pendingReplacements)
        _pendingReplacements.Clear()
        Return ReferenceErrors.Count = 0
    End Function

    Private Sub DetermineReferencesToUpdateShapes(shapes As IEnumerable)
        For Each shape As PowerPoint.Shape In shapes
            If shape Is Nothing Then Continue For

            If shape.Type <> Microsoft.Office.Core.MsoShapeType.msoPicture Then
                Continue For
            End If
            Dim refName = shape.Tags.Item(DMRefNameTag)
            If String.IsNullOrEmpty(refName) Then
                Continue For
            End If

            ' A tag that names no known reference is an error, while an empty value or one equal
            ' to the Ticker tag just means there is nothing to update.
            If Not _refManager.IsReferenceName(refName) Then
                ReferenceErrors.Add(refName)
                Continue For
            End If

            Dim newRefValue = _refManager.GetReferenceValue(refName)
            If String.IsNullOrEmpty(newRefValue) Then
                Continue For
            End If

            If shape.Tags.Item(TickerTag) = newRefValue Then
                Continue For
            End If

            ' Only the first shape seen for a reference name sets its entry, and later shapes with
            ' the same name reuse it in UpdateLogo.
            If _referencesToUpdateShapes.ContainsKey(refName) Then
                Continue For
            End If

            _referencesToUpdateShapes(refName) = newRefValue
        Next
    End Sub

    Private Async Function UpdateLogo(shape As PowerPoint.Shape) As Task
        Dim refName As String = Nothing
        Try
            If shape Is Nothing Then
                Return
            End If

            If shape.Type <> Microsoft.Office.Core.MsoShapeType.msoPicture Then
                Return
            End If

            refName = shape.Tags.Item(DMRefNameTag)
            If String.IsNullOrEmpty(refName) OrElse Not _referencesToUpdateShapes.ContainsKey(refName) Then
                Return
            End If


            Dim logoTicker = shape.Tags.Item(TickerTag)
            ' A shape without a ticker tag is skipped even when its reference is in the map.
            If String.IsNullOrEmpty(logoTicker) OrElse _referencesToUpdateShapes(refName) = logoTicker Then
                Return
            End If

            ' search for the new logo
            Await _logoSearcher.SearchAsync(_referencesToUpdateShapes(refName))
            ' The first search result is taken as the logo, and an empty result counts as an error
            ' for this reference.
            If _logoSearcher.SearchResults.Count = 0 Then
                ReferenceErrors.Add(refName)
                Return
            End If

            ' grab the image
            Dim logoResult As ILogoResult = CType(_logoSearcher.SearchResults(0), ILogoResult)
            Dim logoBytes() As Byte
            Using cancelTokenSource As New CancellationTokenSource
                Try
                    ' A download failure is recorded for this reference and leaves the shape
                    ' untouched.
                    logoBytes = Await _logoService.GetLogoImage(logoResult, MaxLogoSize, cancelTokenSource.Token)
                Catch ex As Exception
                    ReferenceErrors.Add(refName)
                    Return
                End Try
            End Using

            ' replace logo image
            ReplaceLogo(shape, logoBytes, logoResult)
        Catch ex As Exception
            ' Any other exception, including a superseded search's cancellation, is logged and
            ' recorded unless it came before refName was read.
            If Not String.IsNullOrEmpty(refName) Then ReferenceErrors.Add(refName)
            Logger.LogError(ex)
        End Try
    End Function

    Private Sub ReplaceLogo(shape As PowerPoint.Shape, newLogoBytes() As Byte, newLogoResult As ILogoResult)
        Dim done As New TaskCompletionSource(Of Boolean)
        MainThread.Post(
        Sub()
            Dim refName As String
            Try
                refName = shape.Tags(DMRefNameTag)
                Dim slide As PowerPoint.Slide = shape.Parent
                Dim newImage = PasteLogoHelper.PasteLogoAsBytesThoughClipboard(newLogoBytes, slide)
                newImage.Left = shape.Left
                newImage.Top = shape.Top
                ' Pasting puts the new image on top, so it is sent back until it sits just above
                ' the old shape. For example, 5 shapes with the old one at position 2 become 6
                ' after the paste. The loop then runs 6-2-1 = 3 times and moves the image from 6
                ' to 3. Once the old shape is deleted, the image takes position 2.
                For i As Integer = slide.Shapes.Count - shape.ZOrderPosition - 1 To 1 Step -1
                    newImage.ZOrder(Microsoft.Office.Core.MsoZOrderCmd.msoSendBackward)
                Next

                newImage.Tags.Add(DMRefNameTag, refName)

                PasteLogoHelper.SetLogoDimensionsInOrder(newImage)

                ' update ticker and Name tag
                newImage.Name = newLogoResult.Name
                ' The Ticker tag is set to the logo result's Id, which
                ' DetermineReferencesToUpdateShapes later compares with the reference value.
                newImage.Tags.Add(TickerTag, newLogoResult.Id)

                shape.Delete()
            Catch ex As Exception
                If Not String.IsNullOrEmpty(refName) Then ReferenceErrors.Add(refName)
                Logger.LogError(ex)
            Finally
                ' Completing in Finally means the recorded task finishes even when the replacement
                ' throws, so the Task.WhenAll in the public methods does not wait on it forever.
                done.TrySetResult(True)
            End Try
        End Sub, Nothing)
        _pendingReplacements.Add(done.Task)
    End Sub
End Class
End Namespace
