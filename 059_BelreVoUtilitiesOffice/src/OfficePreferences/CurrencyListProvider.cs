/*
 * Holds one fixed list of ten currency codes with English descriptions. The list is built once in
 * the static constructor and shared by every instance through CurrencyList. "LOCAL" comes first
 * and matches the default that FdsFormulaSettings.CurrencyCode returns when no setting is stored.
 */
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OfficePreferences
{
    public class CurrencyListProvider
    {
        private static IList<CurrencyItem> _currencyList;

        static CurrencyListProvider()
        {
             _currencyList = new List<CurrencyItem>()
                                 {
                                     //Explicitly set the English text for the native currency choice
                                     new CurrencyItem() {Code = "LOCAL", Description = "Local"},
                                     new CurrencyItem() {Code = "USD", Description = "US Dollar"},
                                     new CurrencyItem() {Code = "AUD", Description = "Australian Dollar"},
                                     new CurrencyItem() {Code = "CAD", Description = "Canadian Dollar"},
                                     new CurrencyItem() {Code = "CHF", Description = "Swiss Franc"},
                                     new CurrencyItem() {Code = "EUR", Description = "Euro"},
                                     new CurrencyItem() {Code = "GBP", Description = "British Pounds"},
                                     new CurrencyItem() {Code = "HKD", Description = "Hong Kong Dollar"},
                                     new CurrencyItem() {Code = "JPY", Description = "Japanese Yen"},
                                     new CurrencyItem() {Code = "SGD", Description = "Singapore Dollar"},
                                 };
        }

        public IList<CurrencyItem> CurrencyList
        {
            // Returns the shared list itself, so a change made through any instance is seen by all
            // the others.
            get { return _currencyList; }
        }

        /// <summary>
        /// Because this is a struct, reading an item from the list gives a copy, and setting Code
        /// on that copy does not change the stored entry.
        /// </summary>
        public struct CurrencyItem
        {
            public string Code { get; set; }
            public string Description { get; set; }
        }
    }
}
