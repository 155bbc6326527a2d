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
End Class
