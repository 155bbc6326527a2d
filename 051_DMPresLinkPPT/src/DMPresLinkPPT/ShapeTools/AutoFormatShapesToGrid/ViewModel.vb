Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports Microsoft.Office.Interop
Imports DMPresLinkPPT.Logos
Imports DMPPTLib
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT.ShapeTools.AutoFormatShapesToGrid
Public Class ViewModel
    Implements INotifyPropertyChanged

    Private _placeholderShape As PowerPoint.Shape
    ''' <summary>
    ''' Custom sizes and spacings are stored in points; they reach the Model only while the matching
    ''' mode is Custom.
    ''' </summary>
    Private _customRowSpacing As Double
    Private _customColumnSpacing As Double
    Private _customGridHeight As Double
    Private _customGridWidth As Double
    Private _selectedGridSizing As GridSizing
    Private _selectedGridSpacing As GridSpacing
    Private _defaultShapeNamesWarning As DefaultShapeNamesStatus
    ''' <summary>
    ''' Slide size in points, fixed at construction and used to centre custom grids.
    ''' </summary>
    Private ReadOnly _slideHeight As Single
    Private ReadOnly _slideWidth As Single

    ''' <summary>
    ''' Minimum row/column spacing in inches, which will be converted to points for use with the PowerPoint
    ''' model.  (Note that the "point" unit in PowerPoint is 1/72 of an inch.)
    ''' </summary>
    Private Const MinRowColumnSpacingInInches As Double = 1.0 / 25.0

    ''' <summary>
    ''' Minimum row/column spacing in centimeters, which will be converted to points for use with the PowerPoint
    ''' model.  (Note that the "point" unit in PowerPoint is 1/72 of an inch.)
    ''' </summary>
    Private Const MinRowColumnSpacingInCentimeters As Double = 2.54 / 25.0

    ''' <summary>
    ''' Minimum grid height and width in inches, which will be converted to points for use with the PowerPoint
    ''' model.  (Note that the "point" unit in PowerPoint is 1/72 of an inch.)
    ''' </summary>
    Private Const MinGridSizeInInches As Double = 1.0

    ''' <summary>
    ''' Minimum grid height and width in centimeters, which will be converted to points for use with the PowerPoint
    ''' model.  (Note that the "point" unit in PowerPoint is 1/72 of an inch.)
    ''' </summary>
    Private Const MinGridSizeInCentimeters As Double = 2.54

    ''' <summary>
    ''' Callers should use this constructor to get a view model for the Form, as this uses the
    ''' height and width of the user's slide.
    ''' </summary>
    ''' <remarks> The alternative is a constructor that accepts slideHeight and slideWidth arguments, but that
    ''' constructor is more useful for unit testing- a test case can make sure it returns the expected
    ''' values for a given slide size. </remarks>
    Public Sub New(selectedShapes As PowerPoint.Shape())
        ' PageSetup sizes are in points, the same unit the Model uses.
        Me.New(selectedShapes, HostApp.ActivePresentation.PageSetup.SlideHeight, HostApp.ActivePresentation.PageSetup.SlideWidth)
    End Sub

    ''' <summary>
    ''' Takes the slide size in points so it can run without an active presentation.
    ''' </summary>
    Friend Sub New(selectedShapes As PowerPoint.Shape(), slideHeight As Single, slideWidth As Single)

        ' Items we will show in the form.
        _ShapeCount = selectedShapes.Count

        Dim defaultNamedShapes = FindDefaultNamedShapes(selectedShapes)
        _ShapesWithDefaultNames = defaultNamedShapes
        ' Set through the property, so PropertyChanged is raised even though nothing can be
        ' listening yet.
        If defaultNamedShapes.Count > 0 Then
            DefaultShapeNamesWarning = DefaultShapeNamesStatus.NeedsReview
        Else
            DefaultShapeNamesWarning = DefaultShapeNamesStatus.None
        End If

        ' Determine which shapes will be aligned.
        Dim shapesToAlign As List(Of PowerPoint.Shape) = GetShapesToAlign(selectedShapes)
        ' Counted after tagged groups are expanded, so this can be larger than ShapeCount.
        _MaxNumberOfRowsOrColumns = shapesToAlign.Count

        ' Set up measurements of the slide height and width, as well as the maximum grid height and width.
        ' Users can specify a grid that is as tall as the slide.
        _slideHeight = slideHeight
        _slideWidth = slideWidth

        ' UseMetricUnits is already set here because property initializers run before this
        ' constructor body. Spacing may be up to half the slide; e.g. a 540-point slide height
        ' gives 270 points, or 3.75 inches.
        _MaxRowSpacing = If(_UseMetricUnits,
                            DMPointsToCentimeters(_slideHeight / 2.0F),
                            DMPointsToInches(_slideHeight / 2.0F, 0))
        _MaxColumnSpacing = If(_UseMetricUnits,
                            DMPointsToCentimeters(_slideWidth / 2.0F),
                            DMPointsToInches(_slideWidth / 2.0F, 0))
        _MaxGridHeight = If(_UseMetricUnits,
                            DMPointsToCentimeters(_slideHeight),
                            DMPointsToInches(_slideHeight, 0))
        _MaxGridWidth = If(_UseMetricUnits,
                            DMPointsToCentimeters(_slideWidth),
                            DMPointsToInches(_slideWidth, 0))

        ' Initial grid size and row/column spacing, in points.
        Dim initialGridSize As Double = DMInchesToPoints2(4.0, 0)
        ' The inch minimum is used even for metric users: 1/25 inch is 2.88 points. The initial
        ' grid is 4 inches, which is 288 points.
        Dim initialRowColumnSpacing As Double = DMInchesToPoints2(MinRowColumnSpacingInInches, 0)

        ' Initial form values for the Model.
        _Model = New Model() With
        {
            .NumberOfShapesToAlign = shapesToAlign.Count,
            .OrderShapesBy = ShapeToolsUtilities.OrderBy.LeftToRightReadingOrder,
            .AlignShapesInto = Model.AlignInto.Rows,
            .NumberOfRowsOrColumns = 1,
            .GridTop = Convert.ToSingle((_slideHeight - initialGridSize) / 2.0),
            .GridLeft = Convert.ToSingle((_slideWidth - initialGridSize) / 2.0),
            .GridHeight = initialGridSize,
            .GridWidth = initialGridSize,
            .RowSpacing = initialRowColumnSpacing,
            .ColumnSpacing = initialRowColumnSpacing
        }

        ' Store what we'll show on the form.
        _customRowSpacing = initialRowColumnSpacing
        _customColumnSpacing = initialRowColumnSpacing
        _customGridHeight = initialGridSize
        _customGridWidth = initialGridSize
    End Sub

    ''' <summary>
    ''' Returns an empty list when no shapes are selected, when none have default names, or when the
    ''' first shape fails.
    ''' </summary>
    Private Shared Function FindDefaultNamedShapes(ByVal selectedShapes As PowerPoint.Shape()) As List(Of PowerPoint.Shape)
        Dim result = New List(Of PowerPoint.Shape)

        Try
            For Each Shape As PowerPoint.Shape In selectedShapes
                ' Shapes carrying a LogoUpdater.TickerTag value are never flagged, whatever their
                ' name.
                If String.IsNullOrEmpty(Shape.Tags(LogoUpdater.TickerTag)) AndAlso
                    ShapeNamesHelper.IsDefaultName(Shape.Name) Then
                    result.Add(Shape)
                End If
            Next
        Catch ex As Exception
            Logger.LogError("AutoFormatShapesToGrid:  Error while looking for default-named shapes.", ex)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' The key for the PresLink Smart Form is the fact that the <see cref="Me.Model" /> value is
    ''' directly modified by PresLink Smart Form controls. When the value of a ComboBox or Radio button
    ''' is changed, the corresponding value in the model is updated to match. Similarly, when the
    ''' value of a textbox is changed, the corresponding value in the model is updated. The Smart
    ''' Form Model value holds is the key to accessing the values in the ViewModel as they are updated
    ''' after the initial value is set.
    ''' </summary>
    Public ReadOnly Property Model As Model

    ''' <summary>
    ''' Initialized to the number of shapes selected when the smart form is launched.
    ''' This property is for display only.
    ''' </summary>
    Public ReadOnly Property ShapeCount As Int32

    ''' <summary>
    ''' Maximum value for the number allowed in the NumberOfRowsOrColumns Smart Form control.
    ''' </summary>
    Public ReadOnly Property MaxNumberOfRowsOrColumns As Int32

    ''' <summary>
    ''' Depends on the current region, not the UI culture. The MinRowColumnSpacing and MinGridSize
    ''' initializers below read this value, so it must stay declared above them, because
    ''' initializers run in textual order.
    ''' </summary>
    Public ReadOnly Property UseMetricUnits As Boolean = RegionInfo.CurrentRegion.IsMetric

    ' Minimum row/column spacing.
    Public ReadOnly Property MinRowColumnSpacing As Double = If(UseMetricUnits,
                                                                MinRowColumnSpacingInCentimeters,
                                                                MinRowColumnSpacingInInches)

    ' Max row spacing allowed in the NumberOfRowsOrColumns Smart Form control.
    Public ReadOnly Property MaxRowSpacing As Double

    ' Max column spacing allowed in the NumberOfRowsOrColumns Smart Form control.
    Public ReadOnly Property MaxColumnSpacing As Double

    ' Minimum grid size.
    Public ReadOnly Property MinGridSize As Double = If(UseMetricUnits, MinGridSizeInCentimeters, 1.0)

    ' Max grid height allowed in the GridSizing Smart Form control.
    Public ReadOnly Property MaxGridHeight As Double

    ' Max grid width allowed in the GridSizing Smart Form control.
    Public ReadOnly Property MaxGridWidth As Double

    ''' <summary>
    ''' The shapes that have default names (e.g., "autoshape 3").
    ''' </summary>
    Public ReadOnly Property ShapesWithDefaultNames As IEnumerable(Of PowerPoint.Shape)

    ''' <summary>
    ''' Regular property wrapper around a value in our Model. This value is determined when the END
    ''' button is pressed, rather than on the fly. A change in value for this property does not affect
    ''' what the dialog displays.
    ''' </summary>
    Public Property SelectedShapesOrder As ShapeToolsUtilities.OrderBy
        Get
            Return Me.Model.OrderShapesBy
        End Get
        Set(ByVal value As ShapeToolsUtilities.OrderBy)
            ' Only the Model changes; no grid values are recalculated.
            Me.Model.OrderShapesBy = value
            Me.OnPropertyChanged("SelectedShapesOrder")
        End Set
    End Property

    ''' <summary>
    ''' To quickly let the user know whether they can continue ahead without paying attention to whether
    ''' they're setting a radio button. Once the user clicks the Continue button, this value is set to Reviewed.
    ''' </summary>
    Public Enum DefaultShapeNamesStatus
        NeedsReview ' The user hasn't clicked Continue since opening the form.
        Reviewed
        ''' <summary>
        ''' No default-named shapes were found, so no review is needed.
        ''' </summary>
        None
    End Enum

    Public Property DefaultShapeNamesWarning As DefaultShapeNamesStatus
        Get
            Return _defaultShapeNamesWarning
        End Get
        Set(ByVal value As DefaultShapeNamesStatus)
            _defaultShapeNamesWarning = value
            Me.OnPropertyChanged("DefaultShapeNamesWarning")
        End Set
    End Property

    ''' <summary>
    ''' The shapes will be aligned either into a column or a row.
    ''' </summary>
    Public Property SelectedShapeAlignment As Model.AlignInto
        Get
            Return Me.Model.AlignShapesInto
        End Get
        Set(ByVal value As Model.AlignInto)
            Me.Model.AlignShapesInto = value
            Me.OnPropertyChanged("SelectedShapeAlignment")
        End Set
    End Property

    ''' <summary>
    ''' The number of rows or columns into which the shapes will be aligned.
    ''' </summary>
    Public Property NumberOfRowsOrColumns As Int32
        Get
            Return Me.Model.NumberOfRowsOrColumns
        End Get
        Set(ByVal value As Int32)
            Me.Model.NumberOfRowsOrColumns = value
            Me.OnPropertyChanged("NumberOfRowsOrColumns")
        End Set
    End Property

    ''' <summary>
    ''' Enumeration of grid spacing options.
    ''' </summary>
    Public Enum GridSpacing
        AutoFit
        Custom
    End Enum

    Public Property SelectedGridSpacing As GridSpacing
        Get
            Return _selectedGridSpacing
        End Get
        Set(ByVal value As GridSpacing)
            _selectedGridSpacing = value
            ' The Model is updated before the notification so that bindings re-reading the Custom
            ' getters see the new values.
            UpdateModelGridSpacing()
            Me.OnPropertyChanged("SelectedGridSpacing")
        End Set
    End Property

    ''' <summary>
    ''' Enumeration of grid sizing options.
    ''' </summary>
    Public Enum GridSizing
        Custom
        Placeholder
    End Enum

    Public Property SelectedGridSizing As GridSizing
        Get
            Return _selectedGridSizing
        End Get
        Set(ByVal value As GridSizing)
            _selectedGridSizing = value
            ' Must run before the notification, because the CustomGridHeight and CustomGridWidth
            ' getters read from the Model.
            UpdateModelGridSizing()
            Me.OnPropertyChanged("SelectedGridSizing")
        End Set
    End Property

    Public Property DeletePlaceholderShapeUponAlignment As Boolean
        Get
            Return Me.Model.DeletePlaceholderShapeUponAlignment
        End Get
        Set(ByVal value As Boolean)
            Me.Model.DeletePlaceholderShapeUponAlignment = value
            Me.OnPropertyChanged("DeletePlaceholderShapeUponAlignment")
        End Set
    End Property

    Public Property PlaceholderShape As PowerPoint.Shape
        Get
            Return _placeholderShape
        End Get
        Set(ByVal value As PowerPoint.Shape)
            _placeholderShape = value
            ' Also called when sizing is Custom; in that case the Model is simply rewritten with
            ' the custom values.
            UpdateModelGridSizing()
            Me.OnPropertyChanged("PlaceholderShape")
        End Set
    End Property

    ''' <summary>
    ''' In Placeholder mode the getter reports the placeholder's height, not the last value typed
    ''' here.
    ''' </summary>
    Public Property CustomGridHeight As Double
        Get
            ' This is a value that can be stored in Me.Model, so we'll use that to preserve the
            ' grid height when the user switches from using a placeholder to creating a grid
            ' on the fly.
            Return PointsToUnits(Me.Model.GridHeight)
        End Get
        Set(ByVal value As Double)
            ' The custom value is kept in points apart from the Model. Placeholder mode can then
            ' overwrite Model.GridHeight, and the user's value comes back when switching to
            ' Custom.
            _customGridHeight = UnitsToPoints(value)
            UpdateModelGridSizing()
            Me.OnPropertyChanged("CustomGridHeight")
        End Set
    End Property

    Public Property CustomGridWidth As Double
        Get
            Return PointsToUnits(Me.Model.GridWidth)
        End Get
        Set(ByVal value As Double)
            _customGridWidth = UnitsToPoints(value)
            UpdateModelGridSizing()
            Me.OnPropertyChanged("CustomGridWidth")
        End Set
    End Property

    Public Property CustomRowSpacing As Double
        Get
            Return PointsToUnits(Me.Model.RowSpacing)
        End Get
        Set(ByVal value As Double)
            _customRowSpacing = UnitsToPoints(value)
            UpdateModelGridSpacing()
            Me.OnPropertyChanged("CustomRowSpacing")
        End Set
    End Property

    Public Property CustomColumnSpacing As Double
        Get
            Return PointsToUnits(Me.Model.ColumnSpacing)
        End Get
        Set(ByVal value As Double)
            _customColumnSpacing = UnitsToPoints(value)
            UpdateModelGridSpacing()
            Me.OnPropertyChanged("CustomColumnSpacing")
        End Set
    End Property

    ''' <summary>
    ''' Converts points to the display unit: 72 points is 1 inch, or 2.54 centimetres.
    ''' </summary>
    Friend Function PointsToUnits(ByVal points As Double) As Double
        Return If(UseMetricUnits,
                  DMPointsToCentimeters(points),
                  DMPointsToInches(points, 0))
    End Function

    ''' <summary>
    ''' Inverse of PointsToUnits: 2.54 centimetres or 1 inch become 72 points.
    ''' </summary>
    Friend Function UnitsToPoints(ByVal units As Double) As Double
        Return If(UseMetricUnits,
                  DMCentimetersToPoints(units),
                  DMInchesToPoints2(units, 0))
    End Function

    ''' <summary>
    ''' Empty input gives an empty list, which makes MaxNumberOfRowsOrColumns zero.
    ''' </summary>
    Private Function GetShapesToAlign(ByVal selectedShapes() As PowerPoint.Shape) As List(Of PowerPoint.Shape)
        Try
            Dim shapesToAlign As New List(Of PowerPoint.Shape)

            For Each shape As PowerPoint.Shape In selectedShapes

                ' Only a group tagged "DMAlignedGridShape" is replaced by its members; any other
                ' group, and every non-group shape, counts as one shape to align.
                If shape.Type = Microsoft.Office.Core.MsoShapeType.msoGroup AndAlso
                    shape.Tags("DMAlignedGridShape") <> String.Empty Then
                    Dim innerShapes As List(Of PowerPoint.Shape) = GetShapesInGroupWithoutUngrouping(shape)
                    shapesToAlign.AddRange(innerShapes)
                Else
                    shapesToAlign.Add(shape)
                End If
            Next

            Return shapesToAlign
        Catch ex As Exception
            Logger.LogError(ex)

            ' The original exception is only logged, and this replacement makes the constructor
            ' fail.
            Throw New Exception("Failed to get shapes to use for alignment")
        End Try
    End Function

    ''' <summary>
    ''' This function returns the shapes in a group, and evaluates the shapes in nested groups as well,
    ''' allowing us to find all shapes that need to be aligned without ungrouping the layer.
    ''' </summary>
    Private Function GetShapesInGroupWithoutUngrouping(ByVal groupShape As PowerPoint.Shape) As List(Of PowerPoint.Shape)

        Dim shapesToAlign As New List(Of PowerPoint.Shape)

        For Each innerShape As PowerPoint.Shape In groupShape.GroupItems
            ' Nested groups are treated the opposite way from the top level: an untagged nested
            ' group is opened recursively, while a group tagged "DMAlignedGridShape" is kept as
            ' one shape.
            If innerShape.Type = Microsoft.Office.Core.MsoShapeType.msoGroup AndAlso
                innerShape.Tags("DMAlignedGridShape") = String.Empty Then
                Dim nestedInnerShapes As List(Of PowerPoint.Shape) = GetShapesInGroupWithoutUngrouping(innerShape)
                shapesToAlign.AddRange(nestedInnerShapes)
            Else
                shapesToAlign.Add(innerShape)
            End If
        Next

        Return shapesToAlign
    End Function

    ''' <summary>
    ''' Sets Model.GridTop, Model.GridLeft, Model.GridHeight, Model.GridWidth, and Model.PlaceholderShape
    ''' based on the related property in this class.
    ''' </summary>
    Public Sub UpdateModelGridSizing()
        Select Case Me.SelectedGridSizing
            Case GridSizing.Custom
                ' Custom grids are always centred on the slide; e.g. a 720-point slide width and a
                ' 288-point grid give a left of 216.
                Me.Model.GridTop = Convert.ToSingle((_slideHeight - _customGridHeight) / 2.0)
                Me.Model.GridLeft = Convert.ToSingle((_slideWidth - _customGridWidth) / 2.0)
                Me.Model.GridHeight = _customGridHeight
                Me.Model.GridWidth = _customGridWidth
            Case GridSizing.Placeholder
                ' With no placeholder chosen, the Model keeps its previous grid values but its
                ' PlaceholderShape is cleared, so IsPlaceholderShapeMissing stays true until one is set.
                If PlaceholderShape IsNot Nothing Then
                    Me.Model.GridTop = PlaceholderShape.Top
                    Me.Model.GridLeft = PlaceholderShape.Left
                    Me.Model.GridHeight = PlaceholderShape.Height
                    Me.Model.GridWidth = PlaceholderShape.Width
                    Me.Model.PlaceholderShape = PlaceholderShape
                Else
                    Me.Model.PlaceholderShape = Nothing
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Sets Model.RowSpacing and Model.ColumnSpacing based on the related property in this class.
    ''' </summary>
    Private Sub UpdateModelGridSpacing()
        Select Case Me.SelectedGridSpacing
            Case GridSpacing.AutoFit
                Me.Model.RowSpacing = UnitsToPoints(MinRowColumnSpacing)
                Me.Model.ColumnSpacing = UnitsToPoints(MinRowColumnSpacing)
            Case GridSpacing.Custom
                Me.Model.RowSpacing = _customRowSpacing
                Me.Model.ColumnSpacing = _customColumnSpacing
        End Select
    End Sub

    ''' <summary>
    ''' Returns True if the user chose a placeholder rectangle for positioning the aligned shapes,
    ''' but no placeholder is set in the model, presumably because their selection of shapes
    ''' is incompatible.
    ''' </summary>
    Friend Function IsPlaceholderShapeMissing() As Boolean
        ' Model.PlaceholderShape is only assigned in the Placeholder branch of
        ' UpdateModelGridSizing: the chosen shape, or Nothing when none is.
        Return Me.SelectedGridSizing = GridSizing.Placeholder AndAlso Me.Model.PlaceholderShape Is Nothing
    End Function

    ''' <summary>
    ''' Calls Model.AreRowAndColumnSpacingValid to determine whether the user's requested row
    ''' and column spacing are valid, given the grid height/width and number of rows/columns
    ''' into which to align the shapes.
    ''' </summary>
    Friend Function AreRowAndColumnSpacingValid() As Boolean
        Return Me.Model.AreRowAndColumnSpacingValid()
    End Function

    ''' <summary>
    ''' Calls Model.CanShapesFitIntoGrid to determine whether or not the set of shapes will fit into the
    ''' grid, given the minimum shape dimensions, the proposed rows/columns, and the grid height/width.
    ''' </summary>
    Friend Function CanShapesFitIntoGrid() As Boolean
        Return Me.Model.CanShapesFitIntoGrid()
    End Function

#Region "Property changed notification"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every setter in this class passes its name explicitly, so CallerMemberName is only a
    ''' fallback.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

End Class
End Namespace
