Imports UserControl = System.Windows.Controls.UserControl
''' <summary>
''' Public class that declares no members of its own.
''' </summary>
Public Class iTools

End Class
