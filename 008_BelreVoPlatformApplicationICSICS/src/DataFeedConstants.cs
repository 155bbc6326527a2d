namespace  BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    /// <summary>
    /// Constants that are used for the DataFeed results.
    /// </summary>
    public class DataFeedConstants
    {
        /// <summary>
        /// The price currency field name.
        /// </summary>
        public const string PriceCurrencyFieldName = "PRICE_CURRENCY";
    }
}
