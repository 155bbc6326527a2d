/*
 * Code-behind for a control that carries four dependency properties: three strings and a
 * GlobalNaViewModel. Each one is registered with empty PropertyMetadata, so its default value is
 * null and no change callback runs. Only ViewModel has a CLR property here. The other three are
 * read and written through GetValue and SetValue with their static fields, or through bindings.
 */
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.COIWidgets.CoiHook.SettingsManager
{
    /// <summary>
    /// Interaction logic for GlobalNaControl.xaml
    /// </summary>
    public partial class GlobalNaControl
    {
        /// <summary>
        /// The registered name "CustomTextBoxRegistryPath" is what bindings resolve, not this
        /// field's name, so the string and the field must be kept in step when renaming.
        /// </summary>
        public static readonly DependencyProperty CustomTextBoxRegistryPathProperty = DependencyProperty.Register("CustomTextBoxRegistryPath",
                                                                                                                  typeof(string),
                                                                                                                  typeof(GlobalNaControl),
                                                                                                                  new PropertyMetadata());

        /// <summary>
        /// Same pattern as above: a string property named "RegistryPath", owned by GlobalNaControl,
        /// with a null default.
        /// </summary>
        public static readonly DependencyProperty RegistryPathProperty = DependencyProperty.Register("RegistryPath",
                                                                                                      typeof(string),
                                                                                                      typeof(GlobalNaControl),
                                                                                                      new PropertyMetadata());

        public static readonly DependencyProperty OfficeApplicationNameProperty = DependencyProperty.Register("OfficeApplicationName",
                                                                                                              typeof(string),
                                                                                                              typeof(GlobalNaControl),
                                                                                                              new PropertyMetadata());

        /// <summary>
        /// Registered with type GlobalNaViewModel, so WPF rejects a SetValue call with a value of
        /// any other type.
        /// </summary>
        public static readonly DependencyProperty ViewModelProperty = DependencyProperty.Register("ViewModel",
                                                                                                  typeof(GlobalNaViewModel),
                                                                                                  typeof(GlobalNaControl),
                                                                                                  new PropertyMetadata());

        public GlobalNaControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Wraps ViewModelProperty. WPF bindings set the dependency property directly, so any logic
        /// added to this getter or setter would be bypassed by them.
        /// </summary>
        public GlobalNaViewModel ViewModel
        {
            get { return (GlobalNaViewModel)GetValue(ViewModelProperty); }
            set { SetValue(ViewModelProperty, value); }
        }
    }
}
