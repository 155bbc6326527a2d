' Backs a window that rewrites the text of the selected slide shapes from content the user types
' in. ReadShape captures the selection into ShapeData and a shape count. GenerateContentAsync
' sends ShapeData, NewContentText and the size-restriction setting to the response generator,
' stores the returned variations in Responses and applies the first one to the slide. The previous
' and next commands apply another stored variation and move SelectedResponseIndex. Display
' properties such as the variation counter, button captions, tooltips and character count are
' derived from Responses, SelectedResponseIndex and NewContentText, so the setters of those three
' raise change notifications for everything derived from them.
Imports System.Threading
Imports System.Windows.Input
Imports DMPresLinkPPT.PitchFlair.Interfaces
Imports EvtaTra.Utilities
Imports DMPresLinkPPT.PitchFlair.Inputs
Imports DMPresLinkPPT.PitchFlair.Usage
Imports DMPresLinkPPT.PitchFlair.Services
Imports DMPresLinkPPT.Utils
Imports DMUtilities
Imports BelreVo.Office.Productivity.Core.Clients.PitchFlair
Imports BelreVo.Office.Productivity.Core.Clients.PitchFlair.Models
Imports BelreVo.Office.Productivity.Core.DataService.Exceptions
Imports BelreVo.Office.Productivity.Core.Mvvm
Imports BelreVo.Utilities.Office.ErrorDialogue
Imports BelreVo.Utilities.OfficeProgressMeter

Namespace DMPresLinkPPT.PitchFlair
Public Class ViewModel
    Inherits ObservableObject

    ''' <summary>
    ''' Limit on the length of NewContentText; at 20001 characters IsCharacterCountExceeded becomes
    ''' True and CanGenerateContent turns False.
    ''' </summary>
    Public Const InputCharLimit = 20000
    ''' <summary>
    ''' Joined with a suffix such as ".GenerateSlide" to form the action id of each usage-tracked
    ''' command.
    ''' </summary>
    Private Const actionIdPrefix = "RalroMexPowerPoint.ReSlide"

    Public Event CloseRequested As EventHandler
    Public Event ClosePopupRequested As EventHandler
    Private ReadOnly _showErrorCommand As ICommand
    Private ReadOnly _pitchFlairShapesReader As IPitchFlairShapesReader
    Private ReadOnly _pitchFlairResponseGenerator As IPitchFlairResponseGenerator
    Private ReadOnly _pitchFlairContentUpdater As IPitchFlairContentUpdater
    Private ReadOnly _pitchFlairSettings As IPitchFlairSettings
    ''' <summary>
    ''' Cancellation from the user arrives through its OnCancelled event, which GenerateContentAsync
    ''' subscribes to only while a generation runs.
    ''' </summary>
    Private ReadOnly _progressMeter As ICancelableProgressMeter

    ' Handle to the parent host window
    Private ReadOnly _hWnd As IntPtr

    Public ReadOnly Property ReadPitchbookCommand As ICommand
    Public ReadOnly Property GenerateContentCommand As ICommand
    Public ReadOnly Property ViewPreviousVariationCommand As ICommand
    Public ReadOnly Property ViewNextVariationCommand As ICommand
    Public ReadOnly Property ClearCommand As ICommand
    Public ReadOnly Property ClosePopupCommand As ICommand

    Private _aboutButtonText As String = "Click here to learn more"
    Public ReadOnly Property AboutButtonText As String
        Get
            Return _aboutButtonText
        End Get
    End Property

    Public ReadOnly Property ShowDisclaimerOnOpen As Boolean
        Get
            Return _pitchFlairSettings.ShowDisclaimerOnOpen
        End Get
    End Property

    Private _numShapesSelected As Integer
    Private _alwaysOnTop As Boolean
    Private _shapeData As List(Of ShapeData)
    Private _selectedShapeText As String
    Private _newContentText As String
    ''' <summary>
    ''' Index into _responses of the variation currently applied to the slide; it stays 0 even while
    ''' there are no responses.
    ''' </summary>
    Private _selectedResponseIndex As Integer = 0
    ''' <summary>
    ''' Each inner list is one variation with an InputInfo per shape; it starts empty, so
    ''' HasGenerated is False until the first generation.
    ''' </summary>
    Private _responses As New List(Of List(Of InputInfo))
    Private _generationIsNotRunning As Boolean = True
    Private _characterCount As Integer
    ''' <summary>
    ''' Builds the default implementations and takes the owner window handle from the host
    ''' application.
    ''' </summary>
    Public Sub New(ByVal showErrorCommand As ICommand)
        Me.New(
            showErrorCommand,
            New PitchFlairShapesReader(),
            New PitchFlairResponseGenerator(PitchFlairFactory.CreatePitchFlairClient()),
            New PitchFlairContentUpdater(New UndoHelper()),
            New PitchFlairSettings(),
            New ProgressMeter(),
            New IntPtr(mDOM.HostApp.HWND)
        )
        ' _newContentText is still Nothing here, so this publishes a count of 0 and the initial
        ' character-count text.
        UpdateCharacterCount()
    End Sub
    ''' <summary>
    ''' Lets every dependency be supplied from outside; unlike the public constructor, it does not
    ''' call UpdateCharacterCount.
    ''' </summary>
    Friend Sub New(
        ByVal showErrorCommand As ICommand,
        ByVal pitchFlairShapesReader As IPitchFlairShapesReader,
        ByVal pitchFlairResponseGenerator As IPitchFlairResponseGenerator,
        ByVal pitchFlairContentUpdater As IPitchFlairContentUpdater,
        ByVal pitchFlairSettings As IPitchFlairSettings,
        ByVal progressMeter As ICancelableProgressMeter,
        ByVal hWnd As IntPtr
    )
        _showErrorCommand = showErrorCommand
        _pitchFlairShapesReader = pitchFlairShapesReader
        _pitchFlairResponseGenerator = pitchFlairResponseGenerator
        _pitchFlairContentUpdater = pitchFlairContentUpdater
        _pitchFlairSettings = pitchFlairSettings
        _progressMeter = progressMeter
        _hWnd = hWnd

        _ReadPitchbookCommand = New RelayCommand(AddressOf ReadShape, Nothing)
        _ClearCommand = New RelayCommand(AddressOf ClearContentTextBox, Nothing)
        ' The generate command runs asynchronously and records usage, using a builder that
        ' receives this view model; the navigation commands below record usage without a builder.
        _GenerateContentCommand = New DMUtilities.Usage.UserActionRelayCommandAsync(
            AddressOf GenerateContentAsync,
            actionIdPrefix & ".GenerateSlide",
            UsageBuilders.UpdatePitchbookUsageBuilder(Me)
        )
        _ViewPreviousVariationCommand = New DMUtilities.Usage.UserActionRelayCommand(
            AddressOf OnViewPreviousPitchbook,
            actionIdPrefix & ".PreviousVariation",
            Nothing
        )
        _ViewNextVariationCommand = New DMUtilities.Usage.UserActionRelayCommand(
            AddressOf OnViewNextPitchbook,
            actionIdPrefix & ".NextVariation",
            Nothing
        )
        _ClosePopupCommand = New RelayCommand(AddressOf ClosePopup, Nothing)

        ' Goes through the property setter so bindings see the stored setting.
        AlwaysOnTop = _pitchFlairSettings.AlwaysOnTop
    End Sub
    ''' <summary>
    ''' Only AlwaysOnTop is persisted here; any failure is logged and swallowed, so the caller never
    ''' gets an exception.
    ''' </summary>
    Friend Sub SaveSettings()
        Try
            _pitchFlairSettings.SetAlwaysOnTop(_alwaysOnTop)
        Catch ex As Exception
            Logger.LogError("Failed to save ReSlide settings", ex)
        End Try
    End Sub
    ''' <summary>
    ''' A Nothing result leaves the previous selection untouched.
    ''' </summary>
    Private Sub ReadShape()
        Dim shapeResult = _pitchFlairShapesReader.ReadShapes()
        If shapeResult Is Nothing Then Return

        ' ShapeData must be assigned before NumShapesSelected, because that setter only rebuilds
        ' SelectedShapesText when ShapeData is not Nothing.
        Me.ShapeData = shapeResult.Value.Item1
        Me.NumShapesSelected = shapeResult.Value.Item2
    End Sub
    ''' <summary>
    ''' The variation is applied to the slide before the index moves; passing False keeps the slide
    ''' from being cleared. From index 0 the candidate is -1, so nothing happens.
    ''' </summary>
    Private Sub OnViewPreviousPitchbook()
        Dim newSelectedIndex = SelectedResponseIndex - 1
        If newSelectedIndex >= 0 Then
            _pitchFlairContentUpdater.UpdateContent(_responses(newSelectedIndex), False)
            SelectedResponseIndex = newSelectedIndex
        End If
    End Sub
    ''' <summary>
    ''' With 3 responses at index 2 the candidate 3 is not below 3, so nothing happens.
    ''' </summary>
    Private Sub OnViewNextPitchbook()
        Dim newSelectedIndex = SelectedResponseIndex + 1
        If newSelectedIndex < _responses.Count Then
            _pitchFlairContentUpdater.UpdateContent(_responses(newSelectedIndex), False)
            SelectedResponseIndex = newSelectedIndex
        End If
    End Sub
    Private Sub ClearContentTextBox()
        NewContentText = String.Empty
    End Sub
    ''' <summary>
    ''' Raises the close request first, then records that the disclaimer should not open again;
    ''' errors from either step are only logged.
    ''' </summary>
    Private Sub ClosePopup()
        Try
            RaiseEvent ClosePopupRequested(Me, EventArgs.Empty)
            _pitchFlairSettings.DisableDisclaimerOnOpen()
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Async Function GenerateContentAsync() As Task

        ' Clearing this flag also turns CanGenerateContent False for the duration of the run.
        Me.GenerationIsNotRunning = False
        Dim cts As New CancellationTokenSource
        ' The handler closes over cts, so cancelling the progress meter cancels the token passed
        ' to the generator. It is kept in a variable so that the same delegate can be removed in
        ' Finally.
        Dim progressMeterHandler As New EventHandler(Of EventArgs)(Sub() OnProgressMeterCancelled(cts))
        Try
            _progressMeter.Start(mConst.dmPlainCaption(), "Generating Slide", True, _hWnd.ToInt32(), True)

            AddHandler _progressMeter.OnCancelled, progressMeterHandler

            Dim taskResponses = Await _pitchFlairResponseGenerator.GenerateResponsesAsync(ShapeData, NewContentText, ShouldRestrictContentSize, cts.Token)

            ' Read before Responses is replaced, so only the first generation clears the slide;
            ' regenerations pass False.
            Dim shouldClearSlide = Not HasGenerated

            Dim taskTransformedResponses = taskResponses.Select(Function(r) r.ToList())
            Responses = taskTransformedResponses.ToList()
            ' If the generator returns no variations, First throws InvalidOperationException,
            ' which the general catch handles.
            Dim responseFromTask = Responses.First()

            _pitchFlairContentUpdater.UpdateContent(responseFromTask, shouldClearSlide)

            ' When the index was already 0 no notification fires from here, but the Responses
            ' setter has already refreshed the dependent properties.
            SelectedResponseIndex = 0
            _progressMeter.Complete(False)

        Catch ex As PitchFlairServiceException
            ' Service errors show their user message in a dialog owned by the open MainWindow, or
            ' with no owner when none is found; the window itself stays open.
            Dim mainWindow = System.Windows.Application.Current.Windows.OfType(Of MainWindow).FirstOrDefault()
            If mainWindow IsNot Nothing Then
                Dim dialogue = New PitchFlairErrorDialogWindow(mainWindow, ex.UserMessage)
                dialogue.ShowDialog()
                _progressMeter.Complete(False)
            Else
                Dim dialogue = New PitchFlairErrorDialogWindow(Nothing, ex.UserMessage)
                dialogue.ShowDialog()
                _progressMeter.Complete(False)
            End If

        Catch ex As TaskCanceledException
            ' A cancelled generation just closes the meter and shows nothing.
            _progressMeter.Complete(False)
        Catch ex As Exception
            ' Any other failure is logged, asks the host to close this window, and then runs the
            ' error command passed to the constructor.
            Logger.LogError(ex)
            OnCloseRequested()
            _progressMeter.Complete(False)
            _showErrorCommand.Execute(Nothing)
        Finally
            ' Runs after every path, so generation is re-enabled, the cancel handler detached and
            ' the token source disposed even on failure.
            GenerationIsNotRunning = True
            RemoveHandler _progressMeter.OnCancelled, progressMeterHandler
            cts.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Called from the progress meter's OnCancelled event through the handler built in
    ''' GenerateContentAsync.
    ''' </summary>
    Private Sub OnProgressMeterCancelled(ByVal cts As CancellationTokenSource)
        cts.Cancel()
    End Sub
    ''' <summary>
    ''' Reads and writes the settings object directly; no change notification is raised here.
    ''' </summary>
    Public Property ShouldRestrictContentSize As Boolean
        Get
            Return _pitchFlairSettings.ShouldRestrictContentSize
        End Get
        Set
            _pitchFlairSettings.ShouldRestrictContentSize = value
        End Set
    End Property
    Public Property NumShapesSelected As Integer
        Get
            Return _numShapesSelected
        End Get
        Set(ByVal value As Integer)
            ' The text is rebuilt only when the count actually changes and shapes have been read;
            ' selecting the same number of shapes again keeps the old text.
            If SetField(_numShapesSelected, value) AndAlso Not ShapeData Is Nothing Then
                SelectedShapesText = $"Enter your new text and ReSlide will intelligently summarize and replace the existing text within the {NumShapesSelected} selected shape(s)."
            End If
        End Set
    End Property
    Public Property AlwaysOnTop As Boolean
        Get
            Return _alwaysOnTop
        End Get
        Set(ByVal value As Boolean)
            ' Only held in memory here; SaveSettings writes it back to the settings.
            SetField(_alwaysOnTop, value)
        End Set
    End Property
    Public Property ShapeData As List(Of ShapeData)
        Get
            Return _shapeData
        End Get
        Private Set(ByVal value As List(Of ShapeData))
            SetField(_shapeData, value)
        End Set
    End Property
    Public Property SelectedShapesText As String
        Get
            Return _selectedShapeText
        End Get
        Private Set(ByVal value As String)
            SetField(_selectedShapeText, value)
        End Set
    End Property
    Public Property NewContentText As String
        Get
            Return _newContentText
        End Get
        Set(ByVal value As String)
            SetField(_newContentText, value)
            ' Runs on every assignment, even when SetField leaves the value unchanged.
            UpdateCharacterCount()
        End Set
    End Property

    Private Property SelectedResponseIndex As Integer
        Get
            Return _selectedResponseIndex
        End Get
        Set(ByVal value As Integer)
            ' Notifies the properties derived from the index only when SetField returns True.
            If SetField(_selectedResponseIndex, value) Then
                OnPropertyChanged(NameOf(IsPreviousResponseAvailable))
                OnPropertyChanged(NameOf(IsNextResponseAvailable))
                OnPropertyChanged(NameOf(SelectedContentText))
            End If
        End Set
    End Property

    Private Property Responses As List(Of List(Of InputInfo))
        Get
            Return _responses
        End Get
        Set(ByVal value As List(Of List(Of InputInfo)))
            ' Replacing the list refreshes every property derived from the response count.
            If SetField(_responses, value) Then
                OnPropertyChanged(NameOf(HasGenerated))
                OnPropertyChanged(NameOf(IsPreviousResponseAvailable))
                OnPropertyChanged(NameOf(IsNextResponseAvailable))
                OnPropertyChanged(NameOf(SelectedContentText))
                OnPropertyChanged(NameOf(GenerateContentText))
                OnPropertyChanged(NameOf(GenerateContentTooltipText))
                OnPropertyChanged(NameOf(VariationFormRowTooltipText))
            End If
        End Set
    End Property

    Public ReadOnly Property VariationFormRowTooltipText As String
        Get
            If HasGenerated Then Return Nothing

            Return "Content variation selection will be enabled once content has been generated for your slide"
        End Get
    End Property

    Public ReadOnly Property HasGenerated As Boolean
        Get
            Return Responses.Count > 0
        End Get
    End Property

    Public ReadOnly Property IsPreviousResponseAvailable As Boolean
        Get
            Return SelectedResponseIndex > 0
        End Get
    End Property

    Public ReadOnly Property IsNextResponseAvailable As Boolean
        Get
            ' With no responses this is 0 < -1, which is False; with 3 responses it is True at
            ' indexes 0 and 1.
            Return SelectedResponseIndex < Responses.Count - 1
        End Get
    End Property

    Public ReadOnly Property GenerateContentText As String
        Get
            If Responses.Count = 0 Then Return "Generate Content"

            Return "Regenerate Content"
        End Get
    End Property

    Public ReadOnly Property GenerateContentTooltipText As String
        Get
            If Responses.Count = 0 Then Return "Generate new set of variations for your slide"

            Return "Regenerate new set of variations for your slide"
        End Get
    End Property

    Public ReadOnly Property SelectedContentText As String
        Get
            If Responses.Count = 0 Then Return "Variation 0/0"

            ' At index 1 of 3 responses this gives "Variation 2/3".
            Return $"Variation {SelectedResponseIndex + 1}/{Responses.Count}"
        End Get
    End Property

    Public Property GenerationIsNotRunning As Boolean
        Get
            Return _generationIsNotRunning
        End Get
        Set(ByVal value As Boolean)

            SetField(_generationIsNotRunning, value)

            ' Raised regardless of whether SetField changed the flag, so the generate button
            ' always re-evaluates.
            OnPropertyChanged(NameOf(CanGenerateContent))

        End Set
    End Property

    Private Sub OnCloseRequested()
        ' Also raised from the general error path of GenerateContentAsync.
        RaiseEvent CloseRequested(Me, EventArgs.Empty)
    End Sub

    Public ReadOnly Property CharacterCount As Integer
        Get
            Return _characterCount
        End Get
    End Property

    Public ReadOnly Property CharacterCountText As String
        Get
            If CharacterCount > InputCharLimit Then
                Return $"{CharacterCount} of {InputCharLimit} characters used. Please reduce the character count to continue."
            Else
                Return $"{CharacterCount} of {InputCharLimit} characters used."
            End If
        End Get
    End Property

    Public ReadOnly Property IsCharacterCountExceeded As Boolean
        Get
            Return CharacterCount > InputCharLimit
        End Get
    End Property

    Public ReadOnly Property CanGenerateContent As Boolean
        Get
            Return GenerationIsNotRunning AndAlso Not IsCharacterCountExceeded
        End Get
    End Property

    Private Sub UpdateCharacterCount()
        ' Text that is Nothing counts as 0 characters; Length counts UTF-16 code units.
        _characterCount = If(_newContentText?.Length, 0)
        ' The field is written directly rather than through SetField, so every dependent property
        ' is notified here by hand.
        OnPropertyChanged(NameOf(CharacterCount))
        OnPropertyChanged(NameOf(CharacterCountText))
        OnPropertyChanged(NameOf(IsCharacterCountExceeded))
        OnPropertyChanged(NameOf(CanGenerateContent))
    End Sub

End Class
End Namespace
