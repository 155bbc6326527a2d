namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Names of the chart engine attributes that the model sets on the chart root when it builds
    /// the chart.
    /// </summary>
    public static class AttributeID
    {
        public const string SnapMouseToSeries = "SnapMouseToSeries";
        public const string SnappingThreshhold = "SnappingThreshhold";
        public const string InteractivityWithoutEditor = "InteractivityWithoutEditor";
        public const string InteractivitySelectableMask = "InteractivitySelectableMask";
        public const string ResizeEnabled = "ResizeEnabled";
        public const string InteractivityMode = "InteractivityMode";
        public const string FireRightButtonDownBeforeMenu = "FireRightButtonDownBeforeMenu";
        public const string PropertyCoerceFailure = "PropertyCoerceFailure";
    }
}
