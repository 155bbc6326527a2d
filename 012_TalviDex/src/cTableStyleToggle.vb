' Table style toggle whose list, saved as names, is refilled after loading from the table styles
' of mDOM.UserSettings; the rest of its behaviour comes from StyleToggleBase.
Imports EvtaTra
Imports DMVBLibB.iEnum
Imports Newtonsoft.Json

Friend Class cTableStyleToggle
    Inherits StyleToggleBase

    Public Sub New()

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

    <Runtime.Serialization.OnDeserialized()>
    Friend Sub OnDeserializedMethod(context As Runtime.Serialization.StreamingContext)
        ' No Try here, so an exception in this loop is not caught by this handler.
        For Each Item As String In StylesForSerialization
            Styles.Add(mDOM.UserSettings.TableStyles.Item(Item))
        Next
    End Sub
End Class
