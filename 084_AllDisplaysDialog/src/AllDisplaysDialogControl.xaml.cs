using System.Windows;
using System.Windows.Controls;
using AllDisplaysDialog.Properties;

namespace AllDisplaysDialog
{
    /// <summary>
    /// provides dependency object implementation which allows for begin dialog to pass down parameters without reloading anything
    /// </summary>
    public partial class AllDisplaysDialogControl : UserControl
    {
        public AllDisplaysApplication ParentApplication { get; protected set; }

        bool openDisplaysOutsideBelrevo_DoNotUseThisYesEvenYou;
        /// <summary>
        /// Every assignment also saves the value to user settings, including the one made during
        /// Load.
        /// </summary>
        public bool OpenDisplaysOutsideBelrevo
        {
            get { return openDisplaysOutsideBelrevo_DoNotUseThisYesEvenYou; }
            set 
            {
                openDisplaysOutsideBelrevo_DoNotUseThisYesEvenYou = value;
                displayOutsideCheckBox.IsChecked = value;

                // we store this in application settings so that we default to the
                // user's preference the next time this dialog opens when it's
                // not opened via batch click
                Settings.Default.OpenDisplaysOutsideBelrevo = value;
                Settings.Default.Save();
            }
        }


        public AllDisplaysDialogControl()
        {
            Logger.Info("Constructing all displays control");
            InitializeComponent();
            AllDisplaysControl.ComponentSelected += AddComponent;
        }

        public void SetParentApplication(AllDisplaysApplication parentApp)
        {
            ParentApplication = parentApp;
        }

        public void Load(ApplicationState state)
        {
            Logger.Info();
            // Sets the check box and saved preference before the inner control loads.
            OpenDisplaysOutsideBelrevo = state.OpenOutside;
            AllDisplaysControl.Load(state);
            SetContextMenu();
        }

        /// <summary>
        /// Each call appends two more items, so this relies on Load running once per dialog.
        /// </summary>
        void SetContextMenu()
        {
            var addInsideMenuItem = new MenuItem { Header = "Add Inside of BelreVo" };
            addInsideMenuItem.Click += OnAddInside;
            AllDisplaysControl.displayGridContextMenu.Items.Add(addInsideMenuItem);

            var addOutsideMenuItem = new MenuItem { Header = "Add Outside of BelreVo" };
            addOutsideMenuItem.Click += OnAddOutside;
            AllDisplaysControl.displayGridContextMenu.Items.Add(addOutsideMenuItem);
        }

        // the Add button adds the component based on the $OpenDisplaysOutsideBelrevo user preference
        void OnAdd(object sender, RoutedEventArgs e)
        {
            AddComponent(AllDisplaysControl.GetSelectedItem(), OpenDisplaysOutsideBelrevo);
        }

        void OnAddInside(object sender, RoutedEventArgs e)
        {
            AddComponent(AllDisplaysControl.GetSelectedItem(), false);
        }

        void OnAddOutside(object sender, RoutedEventArgs e)
        {
            AddComponent(AllDisplaysControl.GetSelectedItem(), true);
        }

        // this one just uses the default behavior on the OpenDisplaysOutsideBelrevo preference
        // used for double click from DataGrid
        void AddComponent(ComponentNode node)
        {
            AddComponent(node, OpenDisplaysOutsideBelrevo);
        }

        // the real add function
        void AddComponent(ComponentNode node, bool outside)
        {
            if (node == null || node.IsCategory)
            {
                Logger.Warning("attempt to add invalid component");
                return;
            }

            // Needs SetParentApplication to have been called, since ParentApplication is not
            // checked for null.
            Launcher.LaunchComponent(node, outside, ParentApplication.HostHwnd);
        }


        void OnCancel(object sender, RoutedEventArgs e)
        {
            // Unsubscribes before closing so no further double-click launches reach this dialog.
            AllDisplaysControl.ComponentSelected -= AddComponent;
            ParentApplication.Close();
        }

        void OnDisplayOutsideClicked(object sender, RoutedEventArgs e)
        {
            // IsChecked is nullable; only an explicit true counts as outside.
            OpenDisplaysOutsideBelrevo = displayOutsideCheckBox.IsChecked == true;
        }



    }
}
