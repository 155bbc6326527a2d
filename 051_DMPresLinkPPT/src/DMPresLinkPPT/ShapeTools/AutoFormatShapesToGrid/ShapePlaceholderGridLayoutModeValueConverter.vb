Imports System.Globalization
Imports System.Windows.Data

Namespace DMPresLinkPPT.ShapeTools.AutoFormatShapesToGrid
''' <summary>
''' Joins a mode's radio button to the model's mode: checked when the mode is the one the
''' button's parameter names; checking the button sets that mode.
''' </summary>
Public Class ShapePlaceholderGridLayoutModeValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return value IsNot Nothing AndAlso String.Equals(value.ToString(), CStr(parameter), StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If Not Equals(value, True) OrElse Not targetType.IsEnum Then Return Binding.DoNothing
        Return [Enum].Parse(targetType, CStr(parameter), True)
    End Function
End Class

''' <summary>
''' The view's other mode choices (shapes order, fill, autofit, name status) join their buttons
''' to the model the same way.
''' </summary>
Public Class ShapePlaceholderSelectionModeToFrenchValueConverter
    Inherits ShapePlaceholderGridLayoutModeValueConverter
End Class

Public Class ShapeFillToPlaceholderGridValueConverter
    Inherits ShapePlaceholderGridLayoutModeValueConverter
End Class

Public Class ShapePlaceholderShapeNameChangedConverter
    Inherits ShapePlaceholderGridLayoutModeValueConverter
End Class

Public Class ShapeDefaultNameStatusToBooleanConverter
    Inherits ShapePlaceholderGridLayoutModeValueConverter
End Class

Public Class ShapeAutofitModeConverter
    Inherits ShapePlaceholderGridLayoutModeValueConverter
End Class
End Namespace
