' Holds a partial form class's state: a settings object, a fixed "None" style name, two
' table-style references and two flags.
Imports DMFastTrack.DMUtilities
Imports DMFastTrack.DMUtilities.DMExtensions
Imports DMFastTrack.Enums
Imports DMFastTrack.Helpers
Imports DMFastTrack.DMConstants
Imports EvtaTra.UIControls
Imports DMVBLibB_NET
Imports EvtaTra
Imports System.Windows

Namespace VbaForms
Partial Public Class fCreateTableStyle
    Dim gUserSettings As cUserSettings
    Const dmTableStyleNone As String = "None"
    Friend Style As cTableStyle
    Friend NewStyle As cTableStyle
    ''' <summary>
    ''' Both flags start as False, the Visual Basic default, until code sets them.
    ''' </summary>
    Private bSaveAsNew As Boolean
    Private bInitialized As Boolean

End Class


End Namespace
