Imports Newtonsoft.Json
Imports System.ComponentModel
Imports EvtaTra.Utilities

''' <summary>
''' A Model that represents Hotkeys and macros.
''' </summary>
<JsonObject(MemberSerialization.OptIn)>
Public Class HotkeyModel
    Implements INotifyPropertyChanged

    ' Events
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ' Serialized fields.
    <JsonProperty("ActionID")>
    Private gActionID As String

    ''' <summary>
    ''' JSON "Name" holds the friendly name. PermanentName is not serialized at all, because
    ''' OptIn writes only fields marked JsonProperty.
    ''' </summary>
    <JsonProperty("Name")>
    Private gFriendlyName As String

    <JsonProperty("Category")>
    Private gCategory As String

    ''' <summary>
    ''' JSON "Priority" is stored in gImportance.
    ''' </summary>
    <JsonProperty("Priority")>
    Private gImportance As Short

    <JsonProperty("Application")>
    Private gApplication As String

    <JsonProperty("Comments")>
    Private gComments As String

    ' Non-serialized Fields.
    Private gIsDisabled As Boolean
    ''' <summary>
    ''' Not serialized. While it is set, SaveValue reports "Deleted".
    ''' </summary>
    Private gIsDeleted As Boolean
    Private gHasChanged As Boolean

    ''' <summary>
    ''' Shown by ToString whenever it is non-empty.
    ''' </summary>
    Private gHotKey As String ' Hotkey binding if created.
    Private gIsInHotKeyFrame As Boolean

#Region "Properties not directly present in the database"
    ''' <summary>
    ''' These fields are absent from JSON, so a deserialized instance leaves them at False or
    ''' Nothing.
    ''' </summary>
    Private gIsAdmin As Boolean
    Private gPermanentName As String
    Private gDefaultKey As String
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Creates a new, empty HotkeyModel.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates a new HotkeyModel.
    ''' </summary>
    ''' <param name="vActionID">The Globally Unique Identifier for the Action.</param>
    ''' <param name="vPermanentName">The permanent name given to the Hotkey. This is the
    ''' non-localized name.</param>
    ''' <param name="vFriendlyName">The name which is acceptable as a visible name. This
    ''' may be localized.</param>
    ''' <param name="vDefaultKey">The key that is used by default for this action.</param>
    ''' <param name="vCategory">The category of related actions this belongs to.</param>
    ''' <param name="vImportance">The importance of this action in comparison to other
    ''' actions in the same category.</param>
    ''' <param name="vApplication">The application to which this Action belongs.</param>
    Public Sub New(
                   ByVal vActionID As String,
                   ByVal vPermanentName As String,
                   ByVal vFriendlyName As String,
                   ByVal vDefaultKey As String,
                   ByVal vCategory As String,
                   ByVal vImportance As Short,
                   ByVal vApplication As String,
                   ByVal vComments As String)

        MyBase.New()

        gActionID = vActionID
        gPermanentName = vPermanentName
        gFriendlyName = vFriendlyName
        gDefaultKey = vDefaultKey
        gCategory = vCategory
        gImportance = vImportance
        gApplication = vApplication
        gComments = vComments

    End Sub

    ''' <summary>
    ''' Creates a new instance of the HotkeyModel class by copying an existing instance.
    ''' </summary>
    ''' <param name="vHotKeyMacro">The HotkeyModel to copy</param>
    Public Sub New(ByVal vHotKeyMacro As HotkeyModel)

        ' Chaining copies the identity and serialized fields. IsDeleted and IsAdmin are not
        ' copied, so a copy starts undeleted and non-admin.
        Me.New(
              vHotKeyMacro.ActionID,
              vHotKeyMacro.PermanentName,
              vHotKeyMacro.FriendlyName,
              vHotKeyMacro.DefaultKey,
              vHotKeyMacro.Category,
              vHotKeyMacro.Importance,
              vHotKeyMacro.Application,
              vHotKeyMacro.Comments
              )

        ' These are written to fields directly, so copying raises no PropertyChanged.
        gIsDisabled = vHotKeyMacro.IsDisabled
        gHasChanged = vHotKeyMacro.HasChanged
        gIsInHotKeyFrame = vHotKeyMacro.IsInHotKeyFrame

        ' Copy the assigned hotkey.
        gHotKey = vHotKeyMacro.HotKey

    End Sub

    ''' <summary>
    ''' Creates a new instance of the HotkeyModel class from an instance of the
    ''' ActionModel class.
    ''' </summary>
    ''' <param name="vAction">An ActionModel that represents a line from the XML
    ''' file used for actions.</param>
    Public Sub New(ByVal vAction As ActionModel)

        ' Any exception from reading vAction is logged and swallowed. The model keeps whatever
        ' was assigned before the failure. DefaultKey is never set here, so ToString returns
        ' "" until it or HotKey is assigned.
        Try
            ' Populate basic Properties.
            PermanentName = vAction.Name
            FriendlyName = vAction.FriendlyName
            ActionID = vAction.ActionID
            Category = vAction.Category
            Application = vAction.Application
            Comments = vAction.Comments
            Importance = vAction.Priority
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' IsDeleted is set first, so PropertyChanged fires while HasChanged still holds its
    ''' previous value. Listeners reading HasChanged in the handler see the old state.
    ''' </summary>
    Public Sub MarkAsDeletedAndChanged()
        Me.IsDeleted = True
        Me.HasChanged = True
    End Sub

#Region "Exposed properties"

    Public ReadOnly Property SaveValue() As String
        Get
            ' A deleted entry persists the marker "Deleted" in place of its permanent name.
            If IsDeleted Then
                Return "Deleted"
            End If
            Return PermanentName
        End Get
    End Property

    Public Property HasChanged() As Boolean
        Get
            Return gHasChanged
        End Get
        Set(ByVal Value As Boolean)
            ' Raises no event, unlike IsDeleted.
            gHasChanged = Value
        End Set
    End Property

    ''' <summary>
    ''' The friendly name of this action. May be localized.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return Me.FriendlyName
        End Get
    End Property

    ''' <summary>
    ''' The Action ID of this action.
    ''' </summary>
    Public Property ActionID As String
        Get
            Return gActionID
        End Get
        Set(ByVal Value As String)
            gActionID = Value
        End Set
    End Property

    Public Property HotKey As String
        Get
            Return gHotKey
        End Get
        Set(ByVal Value As String)
            gHotKey = Value
        End Set
    End Property

    Public Property DefaultKey As String
        Get
            Return gDefaultKey
        End Get
        Set(ByVal Value As String)
            gDefaultKey = Value
        End Set
    End Property

    Public Property IsDisabled() As Boolean
        Get
            Return gIsDisabled
        End Get
        Set(ByVal Value As Boolean)
            gIsDisabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the Deleted status of this key binding.
    ''' </summary>
    ''' <returns>True if the Deleted status is set.</returns>
    ''' <remarks>If deleted is set true, the property change handler
    ''' is called to indicate to the container that this change must
    ''' be persisted to the database.</remarks>
    Public Property IsDeleted() As Boolean
        Get
            Return gIsDeleted
        End Get
        Set(ByVal Value As Boolean)
            gIsDeleted = Value
            ' Only IsDeleted raises PropertyChanged, and it does so even when the value is
            ' unchanged. Every other setter changes state silently.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsDeleted"))
        End Set
    End Property

    Public Property IsInHotKeyFrame() As Boolean
        Get
            Return gIsInHotKeyFrame
        End Get
        Set(ByVal Value As Boolean)
            gIsInHotKeyFrame = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets if this is an Administrative Hotkey.
    ''' </summary>
    ''' <value>Boolean.</value>
    ''' <returns>True if this hotkey is administrative.</returns>
    ''' <remarks>Administrative hotkeys are special hotkeys assigned to specific
    ''' individuals by name.</remarks>
    Public Property IsAdmin() As Boolean
        Get
            Return gIsAdmin
        End Get
        Set(ByVal Value As Boolean)
            gIsAdmin = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the localized name of a Hotkey Action.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks>This may be localized.</remarks>
    Public Property FriendlyName() As String
        Get
            Return gFriendlyName
        End Get
        Set(ByVal Value As String)
            gFriendlyName = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the category of a Hotkey Action.
    ''' </summary>
    ''' <value>String.</value>
    ''' <returns>String.</returns>
    ''' <remarks>Each action is part of a Category or related actions such as
    ''' PresLink, WordApp, Debug, etc.</remarks>
    Public Property Category() As String
        Get
            Return gCategory
        End Get
        Set(ByVal Value As String)
            gCategory = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets the priority of this action.
    ''' </summary>
    ''' <value>Short.</value>
    ''' <returns>Short.</returns>
    ''' <remarks>Priority from 1 to 4.
    ''' 1: Navigation
    ''' 2: Work
    ''' 3: Other
    ''' 4: Debug.</remarks>
    Public Property Importance() As Short
        Get
            Return gImportance
        End Get
        Set(ByVal Value As Short)
            ' No range check, so values outside 1 to 4 are stored as given.
            gImportance = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the application that manages this action.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks>PresLink, WordApp, Debug, or Online are typical values.</remarks>
    Public Property Application() As String
        Get
            Return gApplication
        End Get
        Set(ByVal Value As String)
            gApplication = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets the permanent name of this action. Also called the uniqe name.
    ''' </summary>
    ''' <value>String.</value> 
    ''' <returns>String.</returns>
    Public Property PermanentName() As String
        Get
            Return gPermanentName
        End Get
        Set(ByVal Value As String)
            gPermanentName = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets the Administrator-supplied Comments field.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks>For administrator information</remarks>
    Public Property Comments() As String
        Get
            Return gComments
        End Get
        Set(ByVal value As String)
            gComments = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the text representation of this hotkey.
    ''' </summary>
    ''' <returns>String representation of this hotkey.</returns>
    ''' <remarks>In most cases, this table is used in a list. This allows
    ''' the class to display itself as it would show up in the list.</remarks>
    Public Overrides Function ToString() As String
        ' Returns nothing when there is neither a default key nor a hotkey. Otherwise an
        ' assigned hotkey overrides the default. For example, DefaultKey "Ctrl+K" with HotKey
        ' "" gives "Ctrl+K", and with HotKey "Alt+K" gives "Alt+K".
        If String.IsNullOrEmpty(DefaultKey) AndAlso String.IsNullOrEmpty(HotKey) Then
            Return ""
        ElseIf String.IsNullOrEmpty(HotKey) Then
            Return DefaultKey
        Else
            Return HotKey
        End If
    End Function

#End Region

End Class
