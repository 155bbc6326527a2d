namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
  /// <summary>
  /// Chart type mapped by name from the host constants noted beside each member. The members use
  /// default numbering, so inserting a member shifts every later value.
  /// </summary>
  public enum ChartType
  {
    // 3D
    ThreeDArea,                    // xl3DArea
    ThreeDAreaStacked,             // xl3DAreaStacked
    ThreeDAreaStacked100,          // xl3DAreaStacked100
    ThreeDBarClustered,            // xl3DBarClustered
    ThreeDBarStacked,              // xl3DBarStacked
    ThreeDBarStacked100,           // xl3DBarStacked100
    ThreeDColumn,                  // xl3DColumn
    ThreeDColumnClustered,         // xl3DColumnClustered
    ThreeDColumnStacked,           // xl3DColumnStacked
    ThreeDColumnStacked100,        // xl3DColumnStacked100
    ThreeDLine,                    // xl3DLine
    ThreeDPie,                     // xl3DPie
    ThreeDPieExploded,             // xl3DPieExploded

    // 2D
    Area,                          // xlArea
    AreaEx,                        // xlAreaEx
    AreaStacked,                   // xlAreaStacked
    AreaStacked100,                // xlAreaStacked100
    AreaStacked100Ex,              // xlAreaStacked100Ex
    AreaStackedEx,                 // xlAreaStackedEx
    BarClustered,                  // xlBarClustered
    BarClusteredEx,                // xlBarClusteredEx
    BarOfPie,                      // xlBarOfPie
    BarStacked,                    // xlBarStacked
    BarStacked100,                 // xlBarStacked100
    BarStacked100Ex,               // xlBarStacked100Ex
    BarStackedEx,                  // xlBarStackedEx
    Boxwhisker,                    // xlBoxwhisker
    Bubble,                        // xlBubble
    Bubble3DEffect,                // xlBubble3DEffect
    BubbleEx,                      // xlBubbleEx
    ColumnClustered,               // xlColumnClustered
    ColumnClusteredEx,             // xlColumnClusteredEx
    ColumnStacked,                 // xlColumnStacked
    ColumnStacked100,              // xlColumnStacked100
    ColumnStacked100Ex,            // xlColumnStacked100Ex
    ColumnStackedEx,               // xlColumnStackedEx
    Combo,                         // xlCombo
    ComboAreaStackedColumnClustered, // xlComboAreaStackedColumnClustered
    ComboColumnClusteredLine,      // xlComboColumnClusteredLine
    ComboColumnClusteredLineSecondaryAxis, // xlComboColumnClusteredLineSecondaryAxis
    ConeBarClustered,              // xlConeBarClustered
    ConeBarStacked,                // xlConeBarStacked
    ConeBarStacked100,             // xlConeBarStacked100
    ConeCol,                       // xlConeCol
    ConeColClustered,              // xlConeColClustered
    ConeColStacked,                // xlConeColStacked
    ConeColStacked100,             // xlConeColStacked100
    CylinderBarClustered,          // xlCylinderBarClustered
    CylinderBarStacked,            // xlCylinderBarStacked
    CylinderBarStacked100,         // xlCylinderBarStacked100
    CylinderCol,                   // xlCylinderCol
    CylinderColClustered,          // xlCylinderColClustered
    CylinderColStacked,            // xlCylinderColStacked
    CylinderColStacked100,         // xlCylinderColStacked100
    Doughnut,                      // xlDoughnut
    DoughnutEx,                    // xlDoughnutEx
    DoughnutExploded,              // xlDoughnutExploded
    Funnel,                        // xlFunnel
    Histogram,                     // xlHistogram
    Line,                          // xlLine
    LineEx,                        // xlLineEx
    LineMarkers,                   // xlLineMarkers
    LineMarkersStacked,            // xlLineMarkersStacked
    LineMarkersStacked100,         // xlLineMarkersStacked100
    LineStacked,                   // xlLineStacked
    LineStacked100,                // xlLineStacked100
    LineStacked100Ex,              // xlLineStacked100Ex
    LineStackedEx,                 // xlLineStackedEx
    OtherCombinations,             // xlOtherCombinations
    Pareto,                        // xlPareto
    Pie,                           // xlPie
    PieEx,                         // xlPieEx
    PieExploded,                   // xlPieExploded
    PieOfPie,                      // xlPieOfPie
    PyramidBarClustered,           // xlPyramidBarClustered
    PyramidBarStacked,             // xlPyramidBarStacked
    PyramidBarStacked100,          // xlPyramidBarStacked100
    PyramidCol,                    // xlPyramidCol
    PyramidColClustered,           // xlPyramidColClustered
    PyramidColStacked,             // xlPyramidColStacked
    PyramidColStacked100,          // xlPyramidColStacked100
    Radar,                         // xlRadar
    RadarFilled,                   // xlRadarFilled
    RadarMarkers,                  // xlRadarMarkers
    RegionMap,                     // xlRegionMap
    StockHLC,                      // xlStockHLC
    StockOHLC,                     // xlStockOHLC
    StockVHLC,                     // xlStockVHLC
    StockVOHLC,                    // xlStockVOHLC
    SuggestedChart,                // xlSuggestedChart
    Sunburst,                      // xlSunburst
    Surface,                       // xlSurface
    SurfaceTopView,                // xlSurfaceTopView
    SurfaceTopViewWireframe,       // xlSurfaceTopViewWireframe
    SurfaceWireframe,              // xlSurfaceWireframe
    Treemap,                       // xlTreemap
    Waterfall,                     // xlWaterfall
    XYScatter,                     // xlXYScatter
    XYScatterEx,                   // xlXYScatterEx
    XYScatterLines,                // xlXYScatterLines
    XYScatterLinesNoMarkers,       // xlXYScatterLinesNoMarkers
    XYScatterSmooth,               // xlXYScatterSmooth
    XYScatterSmoothNoMarkers,      // xlXYScatterSmoothNoMarkers

    // OBJECT-MODEL outcomes (not direct enum XML values)
    Combination,                  // xlCombination  (used by VBA serializer)
    /// <summary>
    /// These outcomes come from the object model rather than from the XML chart-type values.
    /// </summary>
    Custom,                       // xlCustom
    Automatic,                    // xlAutomatic
    None,                         // xlNone
    /// <summary>
    /// Fallback for any chart type with no matching member here.
    /// </summary>
    Unknown
  }
}
