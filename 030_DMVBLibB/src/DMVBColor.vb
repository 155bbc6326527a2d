Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Colours of the add-ins' forms, read by their XAML through x:Static: the back and fore colours of
''' the Windows theme's dialogs.
''' </summary>
Public Module DMVBColor
    Public ReadOnly Property ThemeFormBackColor As Brush
        Get
            Return SystemColors.ControlBrush
        End Get
    End Property

    Public ReadOnly Property ThemeFormForeColor As Brush
        Get
            Return SystemColors.ControlTextBrush
        End Get
    End Property
End Module
