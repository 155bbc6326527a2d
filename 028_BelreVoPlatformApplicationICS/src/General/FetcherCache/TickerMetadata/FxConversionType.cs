/*
 * Three FX conversion capabilities, each with a Description; for the first two, the Description
 * differs from the member name, so SupportsConversion, for example, is described as
 * SupportsFxConversion.
 */
using System.ComponentModel;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;

// ReSharper disable once CheckNamespace
namespace BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata
{
    public enum FxConversionType
    {
		[Description("DoesNotSupportFxConversion")]
        DoesNotSupportConversion,
        [Description("SupportsFxConversion")]
        SupportsConversion,
        [Description("DoesNotSupportRtFxConversionForEndOfDayMode")]
        DoesNotSupportRtFxConversionForEndOfDayMode
    }
}
