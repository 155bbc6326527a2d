' Backs a dialog that lists files sharing the source file's base name and lets the user either
' update from one of them or only view one. The constructor fixes the file list, preselects the
' latest version and picks the update or view-only wording. The user can then change the selection
' and two checkbox states through the bindable properties. Each of the three commands sets its
' outcome flag and then calls the onClose callback. The caller reads DoUpdate, UserCancelled,
' SelectedFileName and the checkbox values from inside or after that callback.
Imports System.Windows.Input
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Models
Imports BelreVo.Utilities.Atlas

Namespace LinkHealing
Public Class PromptLatestVersionViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Button labels come in pairs, one for update mode and one for view-only mode, and the
    ''' underscore marks the access-key letter in WPF labels.
    ''' </summary>
    Friend Const UpdateButtonTextForUpdate As String = "Update From _Selected File"
    Friend Const UpdateButtonTextViewOnly As String = "View _Selected File"
    Friend Const RetainButtonTextForUpdate As String = "Update From _Original File"
    Friend Const RetainButtonTextViewOnly As String = "View _Original File"
    ''' <summary>
    ''' The two explanation texts differ only in their verbs, matching the button pair chosen
    ''' alongside them.
    ''' </summary>
    Friend Const ExplanationTextForUpdate As String =
        "Files in the same location as the source file with the same base name are listed below " &
        "(selected file has the most recent timestamp). If you wish to update from a more recent version of the " &
        "source file, select it below and click 'Update From Selected File'. To update from the " &
        "original file,  click 'Update From Original File'."
    Friend Const ExplanationTextViewOnly As String =
        "Files in the same location as the source file with the same base name are listed below " &
        "(selected file has the most recent timestamp). If you wish to view a more recent version of the " &
        "source file, select it below and click 'View Selected File'. To view the " &
        "original file,  click 'View Original File'."

    ''' <summary>
    ''' Each of the three commands invokes this after setting its outcome flag, so the callback
    ''' already sees the final state.
    ''' </summary>
    Private ReadOnly _onClose As Action
    Private _selectedFileName As String
    Private _isDontPromptAgainChecked As Boolean?
    Private _isRepeatUserAnswerChecked As Boolean?
    ''' <summary>
    ''' _doUpdate and _userCancelled both start False; Update and Retain set only the first, and
    ''' Cancel sets only the second.
    ''' </summary>
    Private _doUpdate As Boolean
    Private _userCancelled As Boolean

    Public ReadOnly Property SourceDirectory As String
    Public ReadOnly Property OriginalFileName As String
    Public ReadOnly Property FilesMatchingBasename As IReadOnlyCollection(Of String)
    Public ReadOnly Property ExplanationText As String
    Public ReadOnly Property UpdateButtonText As String
    Public ReadOnly Property RetainButtonText As String
    Public ReadOnly Property UpdateCommand As ICommand = New DMUtilities.RelayCommand(AddressOf Update, Nothing)
    Public ReadOnly Property RetainCommand As ICommand = New DMUtilities.RelayCommand(AddressOf Retain, Nothing)
    Public ReadOnly Property CancelCommand As ICommand = New DMUtilities.RelayCommand(AddressOf Cancel, Nothing)

    Public ReadOnly Property DoUpdate As Boolean
        Get
            Return _doUpdate
        End Get
    End Property

    Public ReadOnly Property UserCancelled As Boolean
        Get
            Return _userCancelled
        End Get
    End Property

    Public Sub New(sourceDirectory As String, originalFileName As String, latestVersionFile As LatestVersionFile, isForUpdate As Boolean, onClose As Action)

        ' VB string equality treats Nothing and "" as equal, so an empty directory or file name
        ' also throws ArgumentNullException here.
        If sourceDirectory = Nothing Then Throw New ArgumentNullException("sourceDirectory")
        If originalFileName = Nothing Then Throw New ArgumentNullException("originalFileName")
        If latestVersionFile Is Nothing Then Throw New ArgumentNullException("latestVersionFile")
        If onClose Is Nothing Then Throw New ArgumentNullException("onClose")

        Me._onClose = onClose
        _SourceDirectory = sourceDirectory
        _OriginalFileName = originalFileName
        ' The list is taken as given, and the preselected name below is not checked against it.
        _FilesMatchingBasename = latestVersionFile.FilesMatchingBasename

        ' This goes through the property setter, so a change notification fires during
        ' construction unless LatestVersionFilename is Nothing or empty.
        SelectedFileName = latestVersionFile.LatestVersionFilename

        IsRepeatUserAnswerChecked = True
        IsDontPromptAgainChecked = False

        ' isForUpdate only switches the wording; the commands and flags behave the same in both
        ' modes.
        If isForUpdate Then
            _ExplanationText = ExplanationTextForUpdate
            _UpdateButtonText = UpdateButtonTextForUpdate
            _RetainButtonText = RetainButtonTextForUpdate
        Else
            _ExplanationText = ExplanationTextViewOnly
            _UpdateButtonText = UpdateButtonTextViewOnly
            _RetainButtonText = RetainButtonTextViewOnly
        End If

    End Sub

    Public Property SelectedFileName As String
        Get
            Return _selectedFileName
        End Get
        Set(value As String)
            ' Under VB string comparison Nothing equals "", so replacing one with the other
            ' neither stores the value nor notifies.
            If value <> _selectedFileName Then
                _selectedFileName = value
                OnPropertyChanged("SelectedFileName")
            End If
        End Set
    End Property

    Public Property IsRepeatUserAnswerChecked As Boolean?
        Get
            Return _isRepeatUserAnswerChecked
        End Get
        Set(value As Boolean?)
            ' Nullable equality gives Nothing when either side is Nothing, and GetValueOrDefault
            ' turns that into False, so only two equal non-null values skip the update. For
            ' example, Nothing to Nothing still stores and notifies, while True to True does not.
            If Not (value = _isRepeatUserAnswerChecked).GetValueOrDefault() Then
                _isRepeatUserAnswerChecked = value
                OnPropertyChanged("IsRepeatUserAnswerChecked")
            End If
        End Set
    End Property

    Public Property IsDontPromptAgainChecked As Boolean?
        Get
            Return _isDontPromptAgainChecked
        End Get
        Set(value As Boolean?)
            ' This uses the same nullable comparison as IsRepeatUserAnswerChecked, so a Nothing on
            ' either side always stores and notifies.
            If Not (value = _isDontPromptAgainChecked).GetValueOrDefault() Then
                _isDontPromptAgainChecked = value
                OnPropertyChanged("IsDontPromptAgainChecked")
            End If
        End Set
    End Property

    Private Sub Update()
        _doUpdate = True
        _onClose.Invoke()
    End Sub

    Private Sub Retain()
        _doUpdate = False
        _onClose.Invoke()
    End Sub

    ''' <summary>
    ''' _doUpdate is left untouched, so DoUpdate still reports whatever an earlier Update or Retain
    ''' set, or False if neither ran; check UserCancelled before DoUpdate.
    ''' </summary>
    Private Sub Cancel()
        _userCancelled = True
        _onClose.Invoke()
    End Sub
End Class
End Namespace
