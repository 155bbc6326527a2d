Imports EvtaTra.Utilities
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT.ShapeTools
''' <summary>
''' The selection model's start and end: it takes the window's selection and slide as the original
''' ones, follows PowerPoint's selection changes until it is disposed, then gives the user's original
''' selection back when asked to.
''' </summary>
Partial Public Class PowerPointSelectionModel

  Public Sub New(application As PowerPoint.Application,
                 customShapeFilter As Func(Of PowerPoint.Shape, Boolean),
                 allowMultiSelect As Boolean,
                 restoreOriginalSelection As Boolean,
                 originalSelectionBehavior As PowerPointOriginalSelectionBehavior)
    _application = application
    _customShapeFilter = customShapeFilter
    _allowMultiSelect = allowMultiSelect
    _originalSelectionBehavior = originalSelectionBehavior

    Dim originalSelection As PowerPoint.Selection = application.ActiveWindow.Selection
    OriginalShapeSelection = GetOriginalShapeSelection()
    _originalSlide = CType(application.ActiveWindow.View.Slide, PowerPoint.Slide)
    If restoreOriginalSelection Then
      _shapeRestorer = New DMPPTLib.ShapeSelectionRestorer(originalSelection)
    End If

    ProcessOriginalSelection(originalSelection)
    AddHandler _application.WindowSelectionChange, AddressOf OnPowerPointSelectionChange
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    If _haveDisposed Then
      Return
    End If
    _haveDisposed = True

    Try
      RemoveHandler _application.WindowSelectionChange, AddressOf OnPowerPointSelectionChange
      ' The restorer selects the original shapes again as it is disposed.
      _codeInvokedSelection = True
      _shapeRestorer?.Dispose()
    Catch ex As Exception
      Logger.LogError(ex)
    End Try
  End Sub
End Class
End Namespace
