/*
 * Defines the fixed table of result categories for the typeahead and indexes it by Id. Each
 * category has a heading, an Id and two item caps. The constructor fills DisplayCategories in a
 * set order and then copies every entry into SettingsLookup, so the observable collection gives
 * display order and the dictionary gives direct lookup by Id. Each category is a DependencyObject,
 * so its values can be bound or styled, and it belongs to the thread that created it.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Windows;

    public sealed class BelreVoTypeaheadWidgetSettings
    {
        /// <summary>
        /// Keyed by Id and filled only by the constructor. Categories added to DisplayCategories
        /// later are not indexed here, and a repeated Id would keep only the last entry.
        /// </summary>
        internal Dictionary<string, TypeaheadWidgetCategorySettings> SettingsLookup = new Dictionary<string, TypeaheadWidgetCategorySettings>();

        /// <summary>
        /// Every category is created per instance, so each settings object owns copies that can be
        /// changed without affecting other instances.
        /// </summary>
        public BelreVoTypeaheadWidgetSettings()
        {
            // Entries keep the order in which they are added below.
            DisplayCategories = new ObservableCollection<TypeaheadWidgetCategorySettings>();
            DisplayCategories.Add(new TypeaheadWidgetCategorySettings() { DisplayName = "COMMODITIES", Id = "commodities", NormalMaxItems = 10, StressedMaxItems = 3 });
            DisplayCategories.Add(new TypeaheadWidgetCategorySettings() { DisplayName = "PRIVATE EQUITY / VENTURE CAPITAL", Id = "pe", NormalMaxItems = 10, StressedMaxItems = 3 });
            // Two Ids share this heading. Lookup is by Id, so both entries are kept and each can
            // be found on its own.
            DisplayCategories.Add(new TypeaheadWidgetCategorySettings() { DisplayName = "PRIVATE EQUITY / VENTURE CAPITAL", Id = "pevc_firm", NormalMaxItems = 10, StressedMaxItems = 3 });
            DisplayCategories.Add(new TypeaheadWidgetCategorySettings() { DisplayName = "PEOPLE", Id = "people", NormalMaxItems = 10, StressedMaxItems = 3 });
            DisplayCategories.Add(new TypeaheadWidgetCategorySettings() { DisplayName = "PRIVATE COMPANIES", Id = "privco", NormalMaxItems = 10, StressedMaxItems = 3 });
            DisplayCategories.Add(new TypeaheadWidgetCategorySettings() { DisplayName = "PRIVATE COMPANIES PE/VC BACKED", Id = "privco_pevc_backed", NormalMaxItems = 10, StressedMaxItems = 3 });
            DisplayCategories.Add(new TypeaheadWidgetCategorySettings() { DisplayName = "PRIVATE COMPANIES IN REGISTRATION", Id = "privco_in_registration", NormalMaxItems = 10, StressedMaxItems = 3 });
            DisplayCategories.Add(new TypeaheadWidgetCategorySettings() { DisplayName = "BONDS", Id = "fixed_income", NormalMaxItems = 10, StressedMaxItems = 3 });
            DisplayCategories.Add(new TypeaheadWidgetCategorySettings() { DisplayName = "YIELDS", Id = "yields", NormalMaxItems = 10, StressedMaxItems = 3 });
            DisplayCategories.Add(new TypeaheadWidgetCategorySettings() { DisplayName = "FOREX", Id = "mq_forex", NormalMaxItems = 10, StressedMaxItems = 3 });
            DisplayCategories.Add(new TypeaheadWidgetCategorySettings() { DisplayName = "FUTURES", Id = "futures_cc", NormalMaxItems = 10, StressedMaxItems = 3 });
            // NormalMaxItems is 10 for every category except tullet_rates, and StressedMaxItems is
            // never above NormalMaxItems; for example, countries allows 10 normally and 5
            // stressed.
            DisplayCategories.Add(new TypeaheadWidgetCategorySettings() { DisplayName = "COUNTRIES", Id = "countries", NormalMaxItems = 10, StressedMaxItems = 5 });
            DisplayCategories.Add(new TypeaheadWidgetCategorySettings() { DisplayName = "EXCHTRADED FUNDS", Id = "mq_etf", NormalMaxItems = 10, StressedMaxItems = 5 });
            DisplayCategories.Add(new TypeaheadWidgetCategorySettings() { DisplayName = "MUTUAL FUNDS", Id = "mq_mf", NormalMaxItems = 10, StressedMaxItems = 5 });
            DisplayCategories.Add(new TypeaheadWidgetCategorySettings() { DisplayName = "INDICIES", Id = "mq_idx", NormalMaxItems = 10, StressedMaxItems = 8 });
            DisplayCategories.Add(new TypeaheadWidgetCategorySettings() { DisplayName = "EQUITIES", Id = "mil", NormalMaxItems = 10, StressedMaxItems = 8 });
            // Both caps are 3 here, so either cap gives the same limit.
            DisplayCategories.Add(new TypeaheadWidgetCategorySettings() { DisplayName = "SWAPS, IR DERIVATIVES & BOND SPREADS", Id = "tullet_rates", NormalMaxItems = 3, StressedMaxItems = 3 });
            DisplayCategories.Add(new TypeaheadWidgetCategorySettings() { DisplayName = "ECONOMIC ESTIMATES", Id = "sl_econ_sidebar", NormalMaxItems = 10, StressedMaxItems = 5 });
            DisplayCategories.Add(new TypeaheadWidgetCategorySettings() { DisplayName = "CA MUTUAL FUNDS", Id = "mf_caccess", NormalMaxItems = 10, StressedMaxItems = 5 });

            // This runs after all the adds, so the dictionary holds the same instances as the
            // collection and a property change on one is seen through the other.
            foreach (var category in DisplayCategories)
            {
                SettingsLookup[category.Id] = category;
            }
        }

        /// <summary>
        /// The setter is private, so callers can change the contents but cannot replace the
        /// collection.
        /// </summary>
        public ObservableCollection<TypeaheadWidgetCategorySettings> DisplayCategories { get; private set; }
    }

    /// <summary>
    /// Holds one category's settings as dependency properties; unset values read as an empty string
    /// for the text fields and 0 for the caps.
    /// </summary>
    public class TypeaheadWidgetCategorySettings : DependencyObject
    {
        /// <summary>
        /// Registered with FrameworkPropertyMetadata that has no option flags, so changes raise
        /// normal property notifications but do not affect layout or inherit down a tree.
        /// </summary>
        public static readonly DependencyProperty DisplayNameProperty = DependencyProperty.Register("DisplayName",
                                                                                                     typeof(string),
                                                                                                     typeof(TypeaheadWidgetCategorySettings),
                                                                                                     new FrameworkPropertyMetadata(string.Empty));

        public static readonly DependencyProperty IdProperty = DependencyProperty.Register("Id",
                                                                                           typeof(string),
                                                                                           typeof(TypeaheadWidgetCategorySettings),
                                                                                           new FrameworkPropertyMetadata(string.Empty));

        public static readonly DependencyProperty StressedMaxItemsProperty = DependencyProperty.Register("StressedMaxItems",
                                                                                                         typeof(int),
                                                                                                         typeof(TypeaheadWidgetCategorySettings),
                                                                                                         new FrameworkPropertyMetadata(0));

        public static readonly DependencyProperty NormalMaxItemsProperty = DependencyProperty.Register("NormalMaxItems",
                                                                                                         typeof(int),
                                                                                                         typeof(TypeaheadWidgetCategorySettings),
                                                                                                         new FrameworkPropertyMetadata(0));

        /// <summary>
        /// Each CLR wrapper only calls GetValue or SetValue, so bindings and styles that set the
        /// dependency property directly bypass any code added to these accessors.
        /// </summary>
        public string DisplayName {
            get { return (string)GetValue(DisplayNameProperty); }
            set { SetValue(DisplayNameProperty, value); }
        }

        public string Id {
            get { return (string)GetValue(IdProperty); }
            set { SetValue(IdProperty, value); }
        }

        public int StressedMaxItems {
            get { return (int)GetValue(StressedMaxItemsProperty); }
            set { SetValue(StressedMaxItemsProperty, value); }
        }

        public int NormalMaxItems {
            get { return (int)GetValue(NormalMaxItemsProperty); }
            set { SetValue(NormalMaxItemsProperty, value); }
        }
    }
}
