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

    ''' <summary>
    ''' Whether the stored date and time vDateTimeB (as MakeDMDateTime writes it) is later than
    ''' vDateTimeA; False when either can't be read.
    ''' </summary>
    Public Function DMDateTimeBMoreRecent(vDateTimeA As String, vDateTimeB As String) As Boolean
        Dim dateA As Date, dateB As Date
        If Not Date.TryParse(vDateTimeA, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dateA) Then Return False
        If Not Date.TryParse(vDateTimeB, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dateB) Then Return False
        Return dateB > dateA
    End Function
End Class
