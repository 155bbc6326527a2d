Namespace Global.DMVBLibB_NET.GlobalFunctions

    ''' <summary>
    ''' Shared state of the program's dialogs: the common dialog (file, font, colour) shown last.
    ''' </summary>
    Public Module InternationalFuncs
        Public ReadOnly mvCommonDialogs As New CommonDialogs
    End Module

    Public Class CommonDialogs
        ''' <summary>The common dialog shown last, or Nothing once its form has closed.</summary>
        Public lastCommonDialog As Object
    End Class

End Namespace
