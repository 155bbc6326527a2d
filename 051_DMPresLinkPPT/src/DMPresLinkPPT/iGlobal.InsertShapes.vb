Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
Partial Public Class iGlobal

    ''' <summary>
    ''' Called by the ribbon: "RalroMexPowerPoint.InsertShapes" (the name the Insert Shapes
    ''' window's usage actions begin with). The Insert Shapes window over PowerPoint's window, on
    ''' the active template's shape library.
    ''' </summary>
    Public Sub InsertShapes()
        Try
            EnsureTemplateLoaded(False, False)
            fInsertShapes.ShowInsertShapes(New IntPtr(HostApp.HWND))
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

End Class
End Namespace
