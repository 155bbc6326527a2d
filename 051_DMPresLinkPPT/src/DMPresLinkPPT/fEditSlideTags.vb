' Extends the partial window class with a public Boolean field.
Imports EvtaTra
Imports Microsoft.Office.Core

Namespace DMPresLinkPPT
Partial Public Class fEditSlideTags
    Inherits UIControls.VBCompatibleControls.CompatibleWindow
    ''' <summary>
    ''' Starts as False until something assigns it.
    ''' </summary>
    Public gCancel As Boolean


End Class
End Namespace
