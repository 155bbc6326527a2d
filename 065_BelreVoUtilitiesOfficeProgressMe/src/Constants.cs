/*
 * Registry key, setting name and default that switch the meter on, and the 0–100 progress bounds.
 */
namespace BelreVo.Utilities.OfficeProgressMeter
{
    internal class Constants
    {
        public const string XlLinkKeypath = @"Excel Link";
        public const string ShowProgressMeterSetting = "ShowProgressMeter";
        public const bool DefaultShowSetting = true;

        public const byte MinProgress = 0;
        public const byte MaxProgress = 100;
    }
}
