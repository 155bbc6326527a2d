' Holds one action's descriptive data and maps it to JSON through Newtonsoft.Json. Every property
' except Name has a JsonProperty attribute with its own name, so those six are read and written
' under matching JSON fields. HotkeyCollection.FindHotkeyFromAction matches a hot key's
' PermanentName against Name to find the hot key for an action.
Imports System.ComponentModel
Imports Newtonsoft.Json

Public Class ActionModel
    Private _Name As String
    ''' <summary>
    ''' JsonIgnore keeps Name out of both serialization and deserialization, so an object read from
    ''' JSON has Name Nothing until code sets it.
    ''' </summary>
    <JsonIgnore>
    Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Private _FriendlyName As String
    <JsonProperty("FriendlyName")>
    Public Property FriendlyName() As String
        Get
            Return _FriendlyName
        End Get
        Set(ByVal value As String)
            _FriendlyName = value
        End Set
    End Property

    Private _ActionID As String
    <JsonProperty("ActionID")>
    Public Property ActionID() As String
        Get
            Return _ActionID
        End Get
        Set(ByVal value As String)
            _ActionID = value
        End Set
    End Property

    Private _Category As String
    <JsonProperty("Category")>
    Public Property Category() As String
        Get
            Return _Category
        End Get
        Set(ByVal value As String)
            _Category = value
        End Set
    End Property

    ''' <summary>
    ''' Priority is a 16-bit Short, so it holds values from -32768 through 32767.
    ''' </summary>
    Private _Priority As Short
    <JsonProperty("Priority")>
    Public Property Priority() As Short
        Get
            Return _Priority
        End Get
        Set(ByVal value As Short)
            _Priority = value
        End Set
    End Property

    Private _Application As String
    <JsonProperty("Application")>
    Public Property Application() As String
        Get
            Return _Application
        End Get
        Set(ByVal value As String)
            _Application = value
        End Set
    End Property

    Private _Comments As String
    <JsonProperty("Comments")>
    Public Property Comments() As String
        Get
            Return _Comments
        End Get
        Set(ByVal value As String)
            _Comments = value
        End Set
    End Property

    Sub New()
        ' nothing for now.
    End Sub
End Class
