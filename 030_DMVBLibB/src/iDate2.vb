Imports EvtaTra.Utilities
Imports C = DMVBLibB.iVBLibConst
Imports DMUtilities

''' <summary>
''' Has no members of its own; the constructor only calls Object's constructor.
''' </summary>
Public Class iDate2
    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' A date and time as the library stores them (registry values): "yyyy-MM-dd HH:mm:ss",
    ''' which CDate reads back under any locale.
    ''' </summary>
    Public Function MakeDMDateTime(vDate As Date) As String
        Return vDate.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
