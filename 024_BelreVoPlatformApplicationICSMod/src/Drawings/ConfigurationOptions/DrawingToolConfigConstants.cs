/*
 * Declares two static read-only string keys, each set to the text of its own field name.
 */
namespace BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions
{
    public static class DrawingToolConfigConstants
    {
        public static readonly string SupportsHarmonicAverage = "SupportsHarmonicAverage";
        public static readonly string SupportsShowFormula = "SupportsShowFormula";
    }
}
