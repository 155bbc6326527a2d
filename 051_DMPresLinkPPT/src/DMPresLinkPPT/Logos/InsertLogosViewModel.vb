' Runs a dialog that finds a logo, previews it and inserts it as a tagged picture. A search view
' model reports a chosen result, and the logo image is downloaded and shown as a preview
' ("staging"). The insert command downloads the image again and pastes it at a cascading offset.
' Staging and insertion each keep one current CancellationTokenSource in a field: a new request
' cancels the previous one, and only the request that still owns the field may reset shared state
' when it ends. Reference manager selections are pushed through the search view model, so they
' reach staging by the same event path as a typed search.
Imports EvtaTra.Utilities
Imports DMUtilities
Imports DMVBLibB
Imports BelreVo.Office.Productivity.Core
Imports BelreVo.Office.Productivity.Core.Clients.Logos
Imports BelreVo.Office.Productivity.Core.DataService.Exceptions
Imports BelreVo.Office.Productivity.Core.Logo
Imports BelreVo.Utilities.Office.ReferenceManagerWrapper
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Threading

Namespace DMPresLinkPPT.Logos
    Partial Public Class InsertLogosViewModel
        Implements INotifyPropertyChanged
        Implements IDisposable

#Region "Events"
        ''' <summary>
        ''' Raised to ask the view to move keyboard focus; the view model only names the target
        ''' control and holds no reference to controls.
        ''' </summary>
        Public Event SetFocusTo(control As FocusableDialogControl)
#End Region

#Region "Constructors"
        Public Sub New()
            ' Default wiring for the view, using the real logo service connector.
            Me.New(New LogoServiceConnector)
        End Sub

        ''' <summary>
        ''' Lets another ILogoServiceConnector implementation be supplied, since every image
        ''' download goes through _logoService.
        ''' </summary>
        Friend Sub New(logoServiceConnector As ILogoServiceConnector)
            _logoService = logoServiceConnector
        End Sub
#End Region

#Region "Members"
        Private ReadOnly _logoService As ILogoServiceConnector
        ''' <summary>
        ''' Shown in a message box when an insertion fails for any reason other than cancellation or
        ''' disposal.
        ''' </summary>
        Private Const InsertionErrorMessage As String = "An error occurred. Please try inserting the logo again"
#End Region

#Region "Properties For Insert Button Command Binding"
        ''' <summary>
        ''' CanExecute comes from CanInsertLogo and is re-queried whenever InsertDisabled or
        ''' StagedLogoImage is set, because both setters call OnCanExecuteChanged.
        ''' </summary>
        Public Property InsertCommand As New AsyncRelayCommand(Of Object)(AddressOf InsertLogo, AddressOf CanInsertLogo)

#End Region

#Region "Staging Logo Properties"
        Private _stagingStatus As StagingStatus = StagingStatus.Idle
        ''' <summary>
        ''' indicates what is the current status of staging Logo. This property is directly bound with UI using a ViewModel value convertor.
        ''' </summary>
        ''' <returns>StagingStatus </returns>
        Public Property ActiveStagingStatus As StagingStatus
            Get
                Return _stagingStatus
            End Get
            Set(value As StagingStatus)
                ' Skips notification when the status is unchanged, so bound converters are not
                ' re-run needlessly.
                If _stagingStatus = value Then Return
                _stagingStatus = value
                OnPropertyChanged()
            End Set
        End Property

        Private _stagedLogoResult As ILogoResult

        ''' <summary>
        ''' This property is usually set by the Logo typeahead control
        ''' Setting this property will trigger the staging method that 
        ''' attempt to download the logo image and show it on the dialog
        ''' </summary>
        ''' <returns>the ILogo result that was set to be staging</returns>
        Public Property StagedLogoResult As ILogoResult
            Get
                Return _stagedLogoResult
            End Get
            Set(value As ILogoResult)
                _stagedLogoResult = value
                OnPropertyChanged()
                ' HasStagedLogoResult is derived from this property and has no setter of its own,
                ' so its change must be announced here.
                OnPropertyChanged(NameOf(HasStagedLogoResult))
            End Set
        End Property

        Private _stagedLogoImage As Windows.Media.Imaging.BitmapImage

        Public Property StagedLogoImage As Windows.Media.Imaging.BitmapImage
            Get
                Return _stagedLogoImage
            End Get
            Set(value As Windows.Media.Imaging.BitmapImage)
                _stagedLogoImage = value
                ' The image's presence is one of CanInsertLogo's two inputs, so the insert
                ' button's enabled state must be refreshed.
                InsertCommand.OnCanExecuteChanged()
                OnPropertyChanged()
            End Set
        End Property

        Public ReadOnly Property HasStagedLogoResult As Boolean
            Get
                Return StagedLogoResult IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Holds the source of the most recent staging request only; Nothing when no staging
        ''' download is pending.
        ''' </summary>
        Private _stagingTokenSource As CancellationTokenSource = Nothing

        ''' <summary>
        ''' Retrieves the staging logo's image bytes then writes to the stream source of the image component
        ''' </summary>
        Public Async Function StageLogoResult(selection As ILogoResult) As Task
            ActiveStagingStatus = StagingStatus.InProgress
            StagedLogoResult = selection

            If _stagingTokenSource IsNot Nothing Then
                Try
                    _stagingTokenSource.Cancel()
                Catch ex As ObjectDisposedException
                End Try
            End If

            StagedLogoResult = selection

            Using tokenSource As New CancellationTokenSource
                ' Publishing this source as current is what lets a later call cancel this one, and
                ' what the ReferenceEquals checks below use to tell whether this call has been
                ' superseded.
                _stagingTokenSource = tokenSource

                Try
                    Dim imageBytes As Byte() = Await _logoService.GetLogoImage(selection, LogoUpdater.MaxLogoSize, tokenSource.Token)

                    ' The download may complete even though cancellation was requested; this check
                    ' stops a superseded request from overwriting the preview of the newer one.
                    tokenSource.Token.ThrowIfCancellationRequested()

                    StagedLogoImage = ImageUtilities.RenderDataAsBitmapImage(imageBytes)
                    ActiveStagingStatus = StagingStatus.Success
                    ' Together with the image set just above, this makes CanInsertLogo true.
                    InsertDisabled = False
                Catch ex As OperationCanceledException
                    ' Only the current request clears the preview; a request cancelled because a
                    ' newer one started must leave the newer one's InProgress state and selection
                    ' untouched.
                    If Object.ReferenceEquals(tokenSource, _stagingTokenSource) Then ClearStagedLogo(StagingStatus.Idle)
                Catch ex As ObjectDisposedException
                    If Object.ReferenceEquals(tokenSource, _stagingTokenSource) Then ClearStagedLogo(StagingStatus.Idle)
                Catch ex As NoContentException
                    ' Treated as Success with no image, so the preview shows the placeholder while
                    ' insertion stays disabled because StagedLogoImage is Nothing.
                    ClearStagedLogo(StagingStatus.Success)
                    ' no-op: when there is not logo to show we will show empty logo place holder symbol
                Catch ex As RequestTimeoutException
                    ClearStagedLogo(StagingStatus.UnKnownError)
                    Logger.LogError("Staging image retrieval failed", ex)
                Catch ex As Exception
                    ClearStagedLogo(StagingStatus.UnKnownError)
                    Logger.LogError("Image retrieval failed : ", ex)
                End Try

                ' The field is cleared only if it still holds this call's source; if a newer call
                ' replaced it, that source must stay reachable so it can be cancelled.
                If Object.ReferenceEquals(tokenSource, _stagingTokenSource) Then
                    _stagingTokenSource = Nothing
                End If
            End Using
        End Function

        ''' <summary>
        ''' Drops the staged logo and its image, so nothing can be inserted, and shows the status.
        ''' </summary>
        Private Sub ClearStagedLogo(status As StagingStatus)
            StagedLogoResult = Nothing
            StagedLogoImage = Nothing
            InsertDisabled = True
            ActiveStagingStatus = status
        End Sub

        ''' <summary>
        ''' used to open the link in the browser
        ''' </summary>
        ''' <param name="url"></param>
        Public Sub OpenUrl(url As String)
            Try
                ' Hands the URL string to Process.Start to open it; the returned Process is only
                ' disposed, and any failure is logged without telling the user.
                Using process = System.Diagnostics.Process.Start(url)
                    Logger.LogInfo($"Verifying Logo : Opening {url}")
                End Using
            Catch ex As Exception
                Logger.LogError("InsertLogos : Exception while opening link in browser", ex)
            End Try
        End Sub
#End Region

#Region "Insertion Properties And Methods"
        Private _insertionTokenSource As CancellationTokenSource = Nothing
        ''' <summary>
        ''' Offset applied to both Left and Top of each inserted logo; it starts at 0 and grows by
        ''' 10 per successful paste, so the third insertion lands at 20,20. It is never reset while
        ''' this instance lives.
        ''' </summary>
        Private _cascadingLogoPosition As Integer

        ''' <summary>
        ''' Starts True so nothing can be inserted until a staging download succeeds.
        ''' </summary>
        Private _isInsertDisabled As Boolean = True

        Private Property InsertDisabled As Boolean
            Get
                Return _isInsertDisabled
            End Get
            Set(value As Boolean)
                _isInsertDisabled = value
                InsertCommand.OnCanExecuteChanged()
            End Set
        End Property

        ''' <summary>
        ''' Last selection from the reference manager, kept so a later insertion of the matching
        ''' logo can carry its reference name as a tag.
        ''' </summary>
        Private _currentReferenceUpdate As ReferenceUpdate

#End Region


#Region "Reference Manager Properties"
        ''' <summary>
        ''' Processes the selected reference from reference manager
        ''' </summary>
        ''' <param name="reference"></param>
        Friend Async Function ReferenceUpdated(reference As ReferenceUpdate) As Task
            ' A fresh reference update clears an earlier reference-processing error shown in the
            ' dialog.
            If ActiveStagingStatus = StagingStatus.ProcessReferenceError Then ActiveStagingStatus = StagingStatus.Idle
            ' When the update concerns the logo currently staged (IDs compared
            ' case-insensitively), the preview is dropped so that logo cannot be inserted from
            ' stale state.
            If String.Equals(StagedLogoResult?.Id, reference.Reference.Value, StringComparison.OrdinalIgnoreCase) Then
                ClearStagedLogo(StagingStatus.Idle)
            End If
        End Function

        Friend Async Function ProcessReferenceManagerSelect(obj As Object) As Task
            Try
                ' A non-ReferenceUpdate argument makes this cast throw, which the catch below
                ' turns into ProcessReferenceError.
                _currentReferenceUpdate = CType(obj, ReferenceUpdate)
                Dim tickerName = _currentReferenceUpdate.Reference.Value

                ' this will push the selected company from the reference manager into the typeahead
                Await SearchViewModel.SearchCommand.ExecuteAsync(tickerName)

                ' grab the previously pushed company
                Dim reference = CType(CType(SearchViewModel.SearchResults, ObservableCollection(Of Object))(0), ILogoResult)
                ' Takes the first search result. An empty result list makes the indexing throw and
                ' lands in the catch. Selecting the result raises SelectedResultChanged, which
                ' starts staging through SearchViewModel_ResultSelected.
                SearchViewModel.SelectResultCommand.Execute(reference)
            Catch ex As Exception
                Logger.LogError("Failed to select from reference manager and pass it to logo typeahead", ex)
                ClearStagedLogo(StagingStatus.ProcessReferenceError)
            End Try
        End Function

        Public ReadOnly Property ProcessReferenceManagerSelectCommand As New AsyncRelayCommand(Of Object)(AddressOf ProcessReferenceManagerSelect)
        Public ReadOnly Property ReferenceUpdatedCommand As New AsyncRelayCommand(Of ReferenceUpdate)(AddressOf ReferenceUpdated)
#End Region


#Region "Core Insertion Method"
        Public ReadOnly Property IdLookupArgs As New Dictionary(Of String, String) From {
            {"IDENT_RESOLUTION", "TICKER_REGION"},
            {"TYPES", "EQUITY"}
                }

        Public Async Function InsertLogo() As Task

            ' Snapshots the staged result so that restaging during the download below cannot
            ' change which logo this call inserts or how it is named and tagged.
            Dim logoResult = StagedLogoResult
            If logoResult Is Nothing Then
                Logger.LogError("StageLogoResult is null")
                Return
            End If

            ' This cancels the insertion of the logo if the button is clicked twice quickly before it can complete
            If _insertionTokenSource IsNot Nothing Then
                Try
                    _insertionTokenSource.Cancel()
                Catch ex As ObjectDisposedException
                Catch ex As Exception
                    ' Any failure other than disposal is only logged; the new insertion still
                    ' proceeds.
                    Logger.LogError(ex)
                End Try
            End If

            Using tokenSource As New CancellationTokenSource
                _insertionTokenSource = tokenSource
                ' Focus returns to the search bar as soon as insertion starts, ready for the next
                ' search.
                RaiseEvent SetFocusTo(FocusableDialogControl.TypeaheadSearchBar)
                ' Keeps the button disabled during the download; only the call that still owns
                ' _insertionTokenSource re-enables it at the end.
                InsertDisabled = True

                Try

                    ' The image is fetched again with the same maximum size rather than reusing
                    ' the preview bitmap.
                    Dim imageBytes = Await _logoService.GetLogoImage(logoResult, LogoUpdater.MaxLogoSize, tokenSource.Token)

                    ' A superseded insertion stops here and pastes nothing, even if its download
                    ' finished.
                    tokenSource.Token.ThrowIfCancellationRequested()

                    Dim pastedLogo = PasteLogoHelper.PasteLogoAsBytesThoughClipboard(imageBytes, Nothing)
                    pastedLogo.Left = _cascadingLogoPosition
                    pastedLogo.Top = _cascadingLogoPosition
                    _cascadingLogoPosition += 10

                    pastedLogo.Name = logoResult.Name

                    ' Records the logo's Id on the pasted picture under the ticker tag.
                    pastedLogo.Tags.Add(LogoUpdater.TickerTag, logoResult.Id)

                    ' The reference name tag is added only when the last reference manager
                    ' selection has the same Id as the logo being inserted.
                    If _currentReferenceUpdate IsNot Nothing AndAlso _currentReferenceUpdate.Reference IsNot Nothing AndAlso _currentReferenceUpdate.Reference.Value = logoResult.Id Then
                        pastedLogo.Tags.Add(LogoUpdater.DMRefNameTag, _currentReferenceUpdate.Reference.Name)
                    End If

                    PasteLogoHelper.SetLogoDimensionsInOrder(pastedLogo)

                Catch ex As OperationCanceledException
                    ' This is the path that is taken when the insertion is cancelled
                    ' No-op
                Catch ex As ObjectDisposedException
                    ' This can happen if someone exits PowerPoint while the download is happening
                    ' We don't want to spam an error message or crash PowerPoint
                    ' No-op
                Catch ex As RequestTimeoutException
                    Logger.LogError("Insert image retrieval failed", ex)
                    iScreen.DMMsgBoxWPF("", InsertionErrorMessage)
                Catch ex As Exception
                    Logger.LogError("Image retrieval failed : ", ex)
                    iScreen.DMMsgBoxWPF("", InsertionErrorMessage)
                End Try

                ' Only the latest request re-enables insertion; an older, cancelled one must not
                ' enable the button while the newer request is still downloading.
                If Object.ReferenceEquals(tokenSource, _insertionTokenSource) Then
                    _insertionTokenSource = Nothing
                    InsertDisabled = False
                End If
            End Using
        End Function

        Private Function CanInsertLogo() As Boolean
            ' Both conditions are needed: insertion is not in progress or blocked, and a preview
            ' image exists.
            Return Not InsertDisabled AndAlso StagedLogoImage IsNot Nothing
        End Function

#End Region

#Region "TypeaheadSearchViewModel"
        Private _searchViewModel As BrataRex.TypeaheadSearch.TypeaheadSearchViewModel

        Public Property SearchViewModel As BrataRex.TypeaheadSearch.TypeaheadSearchViewModel
            Get
                Return _searchViewModel
            End Get
            Set(value As BrataRex.TypeaheadSearch.TypeaheadSearchViewModel)
                ' Reassigning the same instance returns early, which keeps the handler from being
                ' attached twice.
                If Object.ReferenceEquals(value, _searchViewModel) Then Return

                If _searchViewModel IsNot Nothing Then
                    ' Detaching from the old view model stops its selections from staging logos
                    ' into this dialog.
                    RemoveHandler _searchViewModel.SelectedResultChanged, AddressOf SearchViewModel_ResultSelected
                End If

                _searchViewModel = value

                If _searchViewModel IsNot Nothing Then
                    AddHandler _searchViewModel.SelectedResultChanged, AddressOf SearchViewModel_ResultSelected
                End If

                OnPropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Async Sub because it is an event handler; every exception is caught so none escapes,
        ''' since callers cannot await it.
        ''' </summary>
        Private Async Sub SearchViewModel_ResultSelected(sender As Object, e As Object)
            Try

                Dim selectedLogo = CType(SearchViewModel.SelectedResult, ILogoResult)

                If selectedLogo IsNot Nothing Then
                    Await StageLogoResult(selectedLogo)
                    ' Moves focus to the insert button only when staging produced an insertable
                    ' image.
                    If CanInsertLogo() Then
                        RaiseEvent SetFocusTo(FocusableDialogControl.InsertButton)
                    End If
                End If
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Sub
#End Region

#Region "IDisposable"

        Private _disposedValue As Boolean
        ''' <summary>
        ''' Disposes both token sources and clears their fields, so running calls no longer match in
        ''' their ReferenceEquals checks and leave state alone. The search view model is cleared
        ''' through its property, which also detaches the event handler.
        ''' </summary>
        Protected Sub Dispose(isDisposing As Boolean)
            If isDisposing AndAlso Not _disposedValue Then
                If _stagingTokenSource IsNot Nothing Then
                    _stagingTokenSource.Dispose()
                    _stagingTokenSource = Nothing
                End If

                If _insertionTokenSource IsNot Nothing Then
                    _insertionTokenSource.Dispose()
                    _insertionTokenSource = Nothing
                End If

                If SearchViewModel IsNot Nothing Then
                    SearchViewModel.Dispose()
                    SearchViewModel = Nothing
                End If
            End If

            _disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(isDisposing:=True)
        End Sub
#End Region

#Region "INotifyPropertyChanged"
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' CallerMemberName fills in the calling property's name, so setters can call this without
        ''' arguments.
        ''' </summary>
        Protected Overridable Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = "")
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
#End Region

#Region "Enums"
        ''' <summary>
        ''' InProgress is set when staging starts. Success follows an image or a no-content reply.
        ''' Idle follows a cancellation or a matching reference update. ProcessReferenceError
        ''' follows a failed reference manager selection. UnKnownError follows any other staging
        ''' failure.
        ''' </summary>
        Public Enum StagingStatus
            Idle
            InProgress
            Success
            ProcessReferenceError
            UnKnownError
        End Enum

        ''' <summary>
        ''' Targets that SetFocusTo can ask the view to focus.
        ''' </summary>
        Public Enum FocusableDialogControl
            TypeaheadSearchBar
            InsertButton
        End Enum
#End Region

    End Class

End Namespace
