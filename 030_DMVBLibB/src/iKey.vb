''' <summary>
''' Holds one key definition: its name, modifier and key values, and Excel, admin and disabled
''' flags. The constructor fixes the values, after which only KeyAdmin and KeyExcel can change,
''' while CopyKey overwrites all six fields from another key.
''' </summary>
Public Class iKey

    Private gkeyDisabled As Boolean
    Private gKeyName As String
    Private gKeyMod As Integer
    Private gKeyValue As Integer
    Private gKeyExcel As Boolean
    Private gKeyAdmin As Boolean

    Public Sub New()

    End Sub
    Public Sub New(ByVal vKeyName As String, ByVal vKeyMod As Integer, ByVal vKeyValue As Integer, ByVal vKeyExcel As Boolean, ByVal vKeyAdmin As Boolean)
        gKeyName = vKeyName
        gKeyMod = vKeyMod
        gKeyValue = vKeyValue
        gKeyExcel = vKeyExcel
        gKeyAdmin = vKeyAdmin
        ' A newly built key always starts enabled, and KeyDisabled has no setter.
        gkeyDisabled = False
    End Sub

    Public ReadOnly Property KeyName As String
        Get
            KeyName = gKeyName
        End Get
    End Property

    Public ReadOnly Property KeyValue As Integer
        Get
            KeyValue = gKeyValue
        End Get
    End Property

    Public ReadOnly Property KeyMod As Integer
        Get
            KeyMod = gKeyMod
        End Get
    End Property

    Public ReadOnly Property KeyDisabled As Boolean
        Get
            KeyDisabled = gkeyDisabled
        End Get
    End Property

    ''' <summary>
    ''' KeyAdmin is what iKeyCollection.IsAdminKey reports for a key name.
    ''' </summary>
    Public Property KeyAdmin As Boolean
        Get
            KeyAdmin = gKeyAdmin
        End Get
        Set(vAdminStatus As Boolean)
            gKeyAdmin = vAdminStatus
        End Set
    End Property

    Public Property KeyExcel As Boolean
        Get
            KeyExcel = gKeyExcel
        End Get
        Set(vExcelStatus As Boolean)
            gKeyExcel = vExcelStatus
        End Set
    End Property
    ''' <summary>
    ''' Sets all Keys values for a Key with the values of a supplied Key
    ''' </summary>
    ''' <param name="vKey">The Key from which to copy the values from</param>
    Public Sub CopyKey(vKey As iKey)
        gKeyName = vKey.KeyName
        gKeyMod = vKey.KeyMod
        gKeyValue = vKey.KeyValue
        gKeyExcel = vKey.KeyExcel
        gKeyAdmin = vKey.KeyAdmin
        gkeyDisabled = vKey.KeyDisabled
    End Sub

    Public Overrides Function ToString() As String
        ' Turns a missing name into "" so list displays never get Nothing; a name "Ctrl+A" shows
        ' as "Ctrl+A".
        If String.IsNullOrEmpty(KeyName) Then
            Return ""
        Else
            Return KeyName
        End If
    End Function
End Class
