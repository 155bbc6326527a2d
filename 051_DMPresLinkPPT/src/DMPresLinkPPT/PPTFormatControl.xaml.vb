Namespace DMPresLinkPPT
Partial Public Class PPTFormatControl
End Class
End Namespace
