using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    /// <summary>
    /// Enumeration for defining if the identifier control is for single selection or multiple selections,
    /// which determines which widget the identifier control launches.
    /// </summary>
    public enum IdentifierSelectionMode
    {
        /// <summary>
        /// The single
        /// </summary>
        Single,

        /// <summary>
        /// The multiple
        /// </summary>
        Multiple
    }

    /// <summary>Identifier Resolution Type Option.</summary>
    public enum IdentifierResolutionTypeOption
    {
        /// <summary>Ticker Region.</summary>
        [Description("TICKER_REGION")]
        TickerRegion,
        /// <summary>Ticker Exchange.</summary>
        [Description("TICKER_EXCH")]
        TickerExchange
    }

    /// <summary>Source of a change to the identifiers.</summary>
    public enum IdentifiersChangedSource
    {
        /// <summary>
        /// Other is value 0, so it is the default for an unset source. User edits, clears and local
        /// exchange changes each have their own member.
        /// </summary>
        Other,
        UserModified,
        UserCleared,
        LocalExchangeChanged
    }

    /// <summary>Loading Indicator Type.</summary>
    public enum LoadingIndicatorType
    {
        /// <summary>
        /// Full is value 0 and the default for an unset indicator type.
        /// </summary>
        Full,
        Compact
    }
}
