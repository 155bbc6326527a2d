using System;
using System.Collections.ObjectModel;
using System.Windows;
using EvtaTra.UIControls.VBCompatibleControls;
using EvtaTra.Utilities;
using BrataRex.DynamicControlBar;

namespace BrataRex
{
    /// <summary>
    /// A base class for creating custom chrome window.
    /// </summary>
    public abstract class CustomChromeWindow : CompatibleWindow
    {
        /// <summary>
        /// 12 is used whenever neither the style nor a local value sets the title font size.
        /// </summary>
        public static readonly DependencyProperty TitleFontSizeProperty = DependencyProperty.Register(nameof(TitleFontSize), typeof(double), typeof(CustomChromeWindow),
            new PropertyMetadata(12.0));

        /// <summary>
        /// A list of ControlDataModels to display in the left control stack
        /// </summary>
        public Collection<ControlDataModel> LeftControlModelsSource { get; }

        /// <summary>
        /// A list of ControlDataModels to display in the right control stack
        /// </summary>
        public Collection<ControlDataModel> RightControlModelsSource { get; }

        /// <summary>
        /// The view-model that handles most minimize/maximize operations for this window.
        /// </summary>
        public WindowStateControllerViewModel WindowStateControllerViewModel { get; }

        /// <summary>
        /// A flag for deciding if minimize and maximize button will show. Mdu is one of the only modals we'd
        /// still like have these buttons for and thus this is required.
        /// </summary>
        protected virtual bool ShowMinimizeMaximize => true;

        /// <summary>
        /// The window's content under the chrome's control bars, as a view names it in markup.
        /// </summary>
        public object ContentPanel
        {
            get { return Content; }
            set { Content = value; }
        }

        /// <summary>
        /// Font size of the title text
        /// </summary>
        public double TitleFontSize
        {
            get { return (double)GetValue(TitleFontSizeProperty); }
            set { SetValue(TitleFontSizeProperty, value); }
        }

        /// <summary>
        /// A custom chrome window.
        /// </summary>
        /// <param name="ParentHandle">Parent window handle of the DM window. PLease note: This is
        /// the "handle" and not the "hwnd" (which is just an integer).</param>
        public CustomChromeWindow(IntPtr ParentHandle) : base(ParentHandle)
        {
            LeftControlModelsSource = new ObservableCollection<ControlDataModel>();
            RightControlModelsSource = new ObservableCollection<ControlDataModel>();

            // The virtual property is read during base construction, so an override must not
            // depend on fields set in the derived constructor.
            WindowStateControllerViewModel = new WindowStateControllerViewModel(this)
            {
                ShowMinimizeMaximize = ShowMinimizeMaximize
            };

            // A resource reference lets the style keyed by this type be found once the
            // dictionaries below are merged on Initialized.
            SetResourceReference(StyleProperty, typeof(CustomChromeWindow));
            Initialized += CustomChromeWindow_Initialized;
        }

        private void CustomChromeWindow_Initialized(object sender, EventArgs e)
        {
            AddResourceDictionaries();
        }

        private void AddResourceDictionaries()
        {
            try
            {
                var quartz = new ResourceDictionary();
                var customChromeWindow = new ResourceDictionary();

                // Quartz is merged first so the window template, merged second, overrides any
                // matching keys.
                quartz.Source = new Uri("pack://application:,,,/BelreVo.Platform.Presentation;component/Themes/Quartz.xaml");
                customChromeWindow.Source = new Uri("/BrataRex;component/Resources/CustomChromeWindowTemplate.xaml", UriKind.Relative);

                Resources.MergedDictionaries.Add(quartz);
                Resources.MergedDictionaries.Add(customChromeWindow);
            }
            catch (Exception e)
            {
                Logger.LogError(e);
                // Rethrowing leaves initialization failed instead of showing a window with no
                // template.
                throw;
            }
        }

        static CustomChromeWindow()
        {
            try
            {
                // The default style key is overridden once per type, so the theme looks up the
                // CustomChromeWindow style instead of the Window one.
                DefaultStyleKeyProperty.OverrideMetadata(typeof(CustomChromeWindow), new FrameworkPropertyMetadata(typeof(CustomChromeWindow)));
            }
            catch (Exception e)
            {
                Logger.LogError(e);
                throw;
            }
        }

        /// <summary>
        /// Left empty so the custom chrome shows no default icon.
        /// </summary>
        protected override void SetDefaultIcon()
        {
        }
    }

}
