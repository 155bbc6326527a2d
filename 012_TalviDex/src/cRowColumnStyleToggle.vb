' Groups row and column banding styles under one toggle and supplies the Orientation enum that
' cRowColumnStyle uses to choose between rows and columns. After JSON deserialization, the
' toggle's Styles are rebuilt by looking up each saved name in the user settings' row-column
' styles.
Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization
Friend Class cRowColumnStyleToggle
    Inherits StyleToggleBase
    Enum Orientation
        Row
        Column
    End Enum

    Sub New()
        MyBase.New()
    End Sub

    Public Sub New(vName As String)
        MyBase.New(vName)
    End Sub

    Public Sub New(vName As String, vAccessLevel As Integer)
        MyBase.New(vName, vAccessLevel)
    End Sub

    Public Sub New(vStyles As StyleBaseCollection, vOldToggle As StyleToggleBase)
        MyBase.New(vStyles, vOldToggle)
    End Sub

    ''' <summary>
    ''' A null vStyles is only logged, and Styles keeps whatever the base constructor gave it.
    ''' </summary>
    Public Sub New(vName As String, vStyles As StyleBaseCollection, vAccessLevel As DMVBLibB.iEnum.ConstAccessLevel)
        MyBase.New(vName, vAccessLevel)
        If vStyles IsNot Nothing Then
            Styles = vStyles
        Else
            EvtaTra.Utilities.Logger.LogWarning("Empty styles collection was passed in. Defaulting to an empty collection.")
        End If
    End Sub

    <OnDeserialized>
    Friend Sub OnDeserializedMethod(context As StreamingContext)
        For Each styleName As String In StylesForSerialization
            Styles.Add(mDOM.UserSettings.RowColumnStyles.Item(styleName))
        Next styleName
    End Sub

    ''' <summary>
    ''' Opens the every-other-row/column page only when called from the settings form and that form
    ''' exists.
    ''' </summary>
    Private Sub SafelySwitchToEveryOtherPage(vFromUSForm As Boolean)
        If vFromUSForm Then
            If mDOM.currentUserSettingForm IsNot Nothing Then
                mDOM.currentUserSettingForm.SwitchToEveryOtherRowColumnPage()
            End If
        End If
    End Sub
End Class
