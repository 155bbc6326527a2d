' Keeps one Word Global object, created when the module first loads.
Imports Word = Microsoft.Office.Interop.Word

Friend Module UpgradeSupport

    Friend WordGlobal_definst As New Word.[Global]

End Module
