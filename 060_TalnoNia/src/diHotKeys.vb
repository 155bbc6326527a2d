' Declares diHotKeys as a public class with no members.
Imports EvtaTra

Public Class diHotKeys
End Class
