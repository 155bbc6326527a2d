' Module-level private fields hold a window class name, a window title, a single-match flag and
' the found handles.
Option Explicit On

Module mWinEnum
    Private gClassToMatch As String
    Private gWinTitleToMatch As String
    Private gJustOne As Boolean
    Private gFoundHndls

End Module
