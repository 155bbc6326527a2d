' iSort2 is declared as a public type without any members.
Imports EvtaTra.Utilities
Imports DMUtilities.StringUtilities

Public Class iSort2
    
End Class
