/*
 * Exposes the values of eFQLMode as a bindable list that two string properties can narrow. The
 * constructor fills LsModes with every enum value. A later change to InclModes or ExclModes clears
 * the list and refills it from a comma-separated list of enum descriptions. SelectedValue is a
 * plain dependency property that holds the chosen value.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using BelreVo.QRLib.UI;
using QuickReportUI;

namespace BelreVo.QRLib.UI.Controls
{
    /// <summary>
    /// Interaction logic for FQLModeControl.xaml
    /// </summary>
    internal partial class FQLModeControl : UserControl
    {
        /// <summary>
        /// Backs LsModes. The same instance is kept and changed in place, so bindings to it see
        /// each Clear and Add.
        /// </summary>
        public ObservableCollection<eFQLMode> lsModes = new ObservableCollection<eFQLMode>();

        /// <summary>
        /// With "nil" as the default, the change callback runs only when a different value is set.
        /// An empty string reaches the callback but leaves the list as it is.
        /// </summary>
        public static DependencyProperty InclModesProperty = DependencyProperty.Register("InclModes", typeof(string), typeof(FQLModeControl),
                                                                               new FrameworkPropertyMetadata("nil", InclModesPropertyChanged));
        public static DependencyProperty ExclModesProperty = DependencyProperty.Register("ExclModes", typeof(string), typeof(FQLModeControl),
                                                                               new FrameworkPropertyMetadata("nil", ExclModesPropertyChanged));
        public static DependencyProperty SelectedValueProperty = DependencyProperty.Register("SelectedValue", typeof(object), typeof(FQLModeControl));

        public FQLModeControl()
        {
            // Filled before InitializeComponent so the collection already holds every mode when
            // the control's markup loads.
            InitLsModes(); 
            InitializeComponent();
        }

        private void InitLsModes()
        {
            // Initialize the collection of available FQL modes.
            string[] names = Enum.GetNames(typeof(eFQLMode));
            foreach (string s in names)
            {
                var enumValue = (eFQLMode)Enum.Parse(typeof(eFQLMode), s);
                LsModes.Add(enumValue);
            }
        }

        public ObservableCollection<eFQLMode> LsModes
        {
            get { return lsModes; }
        }

        public string InclModes
        {
            get { return (string)GetValue(InclModesProperty); }
            set { SetValue(InclModesProperty, value); }
        }

        public string ExclModes
        {
            get { return (string)GetValue(ExclModesProperty); }
            set { SetValue(ExclModesProperty, value); }
        }

        /// <summary>
        /// Both properties share this filter. Each enum value's description is compared exactly,
        /// with no trimming, against the split items, and values are added in enum declaration
        /// order. For example, InclModes "A,B" keeps the modes described as A or B, and ExclModes
        /// "A" keeps all the others. Each call starts with Clear, so the property that changed last
        /// decides the list.
        /// </summary>
        private static void ModesPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e, bool include)
        {
            if (!(e.NewValue is string))
                return;

            if ((e.NewValue as string ?? "") == "")
                return;

            FQLModeControl control = obj as FQLModeControl;
            control.LsModes.Clear();

            string[] LsModesToProcess = (e.NewValue as string).Split(',');

            string[] names = Enum.GetNames(typeof(eFQLMode));
            foreach (string s in names)
            {
                var enumValue = (eFQLMode)Enum.Parse(typeof(eFQLMode), s);
                string desc = EnumDescriptionConverter.Convert(enumValue, typeof(eFQLMode)) as string;
                string found = Array.Find(LsModesToProcess, m => m == desc);
                // && binds before ||, so a value is kept on a match when including and on no match
                // when excluding.
                if (include && found != default(string) || !include && found == default(string))
                    control.LsModes.Add(enumValue);
            }
        }

        private static void InclModesPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            ModesPropertyChanged(obj, e, true);
        }

        private static void ExclModesPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            ModesPropertyChanged(obj, e, false);
        }

        public object SelectedValue
        {
            get { return GetValue(SelectedValueProperty); }
            set { SetValue(SelectedValueProperty, value); }
        }
    }
}
