''' <summary>
''' Adds no members of its own here.
''' </summary>
Public Class diHotKeys
    Implements DMInterfaces.IHotKeyHandler


End Class
