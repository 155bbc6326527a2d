/*
 * Keeps a list of currencies for display: the repository's currencies, with pseudo-entries for
 * local, security and reporting currency added at the front. Changing ShowReportingCurrency,
 * ShowSecurityCurrency or LocalCurrency rebuilds that same list in place. SelectedItem swaps an
 * Identifier that has only an id for the list entry with that id.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Collections.ObjectModel;
using BelreVo.QRLib.Data;

namespace BelreVo.QRLib.UI.Controls
{
    /// <summary>
    /// CurrencyControl.xaml 的互動邏輯
    /// </summary>
    internal partial class CurrencyControl : UserControl
    {
        /// <summary>
        /// Backing list returned by LsCurrency. It is cleared and refilled in place and never
        /// replaced, so anything bound to it sees each rebuild through collection change
        /// notifications.
        /// </summary>
        ObservableCollection<Identifier> _ls_currency = new ObservableCollection<Identifier>();

        #region Constructor

        public CurrencyControl()
        {
            // This runs before InitializeComponent, so the dependency properties still hold their
            // defaults. The first list therefore has the reporting entry, no security entry and a
            // plain local entry. Values set later from markup rebuild the list through the change
            // callbacks.
            InitLsCurrency();
            InitializeComponent();
        }

        #endregion

        #region Internal Member

        void InitLsCurrency()
        {
            _ls_currency.Clear();
            if (QuickReportUI.Repository.Instance.LsCurrency != null)
            {
                foreach (Identifier currency in QuickReportUI.Repository.Instance.LsCurrency)
                {
                    _ls_currency.Add(currency);
                }
            }
            // Each pseudo-entry is inserted at index 0, so the last one added ends up first. With
            // both flags set, the order is local, security, reporting, then the repository
            // currencies.
            if (ShowReportingCurrency)
            {
                _ls_currency.Insert(0, new Identifier() { id = "¤REPORT", name = "Reporting Currency" });
            }
            if (ShowSecurityCurrency)
            {
                _ls_currency.Insert(0, new Identifier() { id = "¤SECURITY", name = "Security Currency" });
            }
            // For example, a LocalCurrency with id "EUR" gets the label "Local Currency - EUR". A
            // null LocalCurrency, or one with a null id, gets the bare label.
            if (LocalCurrency == null || LocalCurrency.id == null)
            {
                _ls_currency.Insert(0, new Identifier() { id = "¤LOCAL", name = "Local Currency" });
            }
            else
            {
                _ls_currency.Insert(0, new Identifier() { id = "¤LOCAL", name = "Local Currency - " + LocalCurrency.id });
            }
        }

        #endregion

        #region Public Properties

        public ObservableCollection<Identifier> LsCurrency
        {
            get
            {
                return _ls_currency;
            }
        }

        public System.Windows.Thickness GroupBoxPadding
        {
            get { return (System.Windows.Thickness)GetValue(GroupBoxPaddingProperty); }
            set { SetValue(GroupBoxPaddingProperty, value); }
        }

        public static readonly DependencyProperty GroupBoxPaddingProperty =
            DependencyProperty.Register("GroupBoxPadding", typeof(System.Windows.Thickness), typeof(CurrencyControl), new FrameworkPropertyMetadata(new System.Windows.Thickness(0.0f)));

        public bool ShowReportingCurrency
        {
            get { return (bool)GetValue(ShowReportingCurrencyProperty); }
            set { SetValue(ShowReportingCurrencyProperty, value); }
        }

        public static readonly DependencyProperty ShowReportingCurrencyProperty =
            DependencyProperty.Register("ShowReportingCurrency", typeof(bool), typeof(CurrencyControl), new FrameworkPropertyMetadata(true,
                new PropertyChangedCallback(ShowReportingCurrencyPropertyChanged)));

        private static void ShowReportingCurrencyPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            ((CurrencyControl)obj).InitLsCurrency();
        }

        public bool ShowSecurityCurrency
        {
            get { return (bool)GetValue(ShowSecurityCurrencyProperty); }
            set { SetValue(ShowSecurityCurrencyProperty, value); }
        }

        public static readonly DependencyProperty ShowSecurityCurrencyProperty =
            DependencyProperty.Register("ShowSecurityCurrency", typeof(bool), typeof(CurrencyControl), new FrameworkPropertyMetadata(false,
                new PropertyChangedCallback(ShowSecurityCurrencyPropertyChanged)));

        private static void ShowSecurityCurrencyPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            ((CurrencyControl)obj).InitLsCurrency();
        }

        public Identifier LocalCurrency
        {
            get { return (Identifier)GetValue(LocalCurrencyProperty); }
            set { SetValue(LocalCurrencyProperty, value); }
        }

        public static readonly DependencyProperty LocalCurrencyProperty =
            DependencyProperty.Register("LocalCurrency", typeof(Identifier), typeof(CurrencyControl), new FrameworkPropertyMetadata(null,
                new PropertyChangedCallback(LocalCurrencyPropertyChanged)));

        private static void LocalCurrencyPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            ((CurrencyControl)obj).InitLsCurrency();
        }

        public Object SelectedItem
        {
            get { return GetValue(SelectedItemProperty); }
            set { SetValue(SelectedItemProperty, value); }
        }

        public static readonly DependencyProperty SelectedItemProperty =
            DependencyProperty.Register("SelectedItem", typeof(Object), typeof(CurrencyControl), new FrameworkPropertyMetadata(null,
                new PropertyChangedCallback(SelectedItemPropertyChanged)));
        /// <summary>
        /// Only an Identifier with a non-null id and a null or empty name is replaced by the list
        /// entry with the same id. Any other value is left as it was: a non-Identifier, a null id,
        /// a non-empty name, or an id that is not in the list.
        /// </summary>
        private static void SelectedItemPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            if ((e.NewValue is Identifier) == false)
            {
                return;
            }
            Identifier currency = (Identifier)e.NewValue;
            if (currency.id == null)
            {
                return;
            }
            if ((currency.name ?? "") != "")
            {
                return;
            }
            // Matches on id alone and takes the first hit. Setting SelectedItem to the match
            // re-enters this callback, and it stops there because the match is found again and the
            // value does not change.
            Identifier match = ((CurrencyControl)obj).LsCurrency.FirstOrDefault(c => c.id == currency.id);
            if (match == null)
            {
                return;
            }
            ((CurrencyControl)obj).SelectedItem = match;
        }

        #endregion
    }
}
