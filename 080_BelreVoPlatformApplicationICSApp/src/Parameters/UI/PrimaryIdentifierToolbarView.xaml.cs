namespace BelreVo.Platform.Application.ICS.Application.Parameters.UI
{
    using System.Windows;
    using System.Windows.Controls;
    using System.Diagnostics.CodeAnalysis;
    using BelreVo.Platform.Application.ICS.Application.Controls;

    /// <summary>
    /// Interaction logic for PrimaryIdentifierToolbarView.xaml
    /// </summary>
    public partial class PrimaryIdentifierToolbarView
    {
        #region Fields

#pragma warning disable SA1401, CA1823
        /// <summary>
        /// Dependancy Property for <see cref="ShowIdentifierSelector"/>
        /// </summary>
        public static readonly DependencyProperty ShowIdentifierSelectorProperty = DependencyProperty.Register("ShowIdentifierSelector", typeof(bool), typeof(PrimaryIdentifierToolbarView), new FrameworkPropertyMetadata(true));

        /// <summary>
        /// Dependancy Property for <see cref="ShowGraphAllModeToggler"/>
        /// </summary>
        public static readonly DependencyProperty ShowGraphAllModeTogglerProperty = DependencyProperty.Register("ShowGraphAllModeToggler", typeof(bool), typeof(PrimaryIdentifierToolbarView), new FrameworkPropertyMetadata(true));

        /// <summary>
        /// Dependancy Property for <see cref="ShowIdentifierLocker"/>
        /// </summary>
        public static readonly DependencyProperty ShowIdentifierLockerProperty = DependencyProperty.Register("ShowIdentifierLocker", typeof(bool), typeof(PrimaryIdentifierToolbarView), new FrameworkPropertyMetadata(true));
#pragma warning restore SA1401, CA1823
#endregion Fields
       
        /// <summary>
        /// Initializes a new instance of the <see cref="PrimaryIdentifierToolbarView"/> class.
        /// </summary>
        public PrimaryIdentifierToolbarView()
        {
            // Loads the XAML layout, which presumably binds the Show flags to the visibility of
            // the matching parts.
            InitializeComponent();
        }

        /// <summary>
        /// Gets or sets a value indicating whether this instance shows the identifier selector 
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance shows the identifier selector; otherwise, <c>false</c>.
        /// </value>
        public bool ShowIdentifierSelector
        {
            get
            {
                // The CLR wrapper only gets and sets the dependency property; bindings and styles
                // bypass it, so logic added here would not always run.
                return (bool)GetValue(ShowIdentifierSelectorProperty);
            }

            set
            {
                // SetValue writes a local value, which takes precedence over style setters for
                // this property.
                this.SetValue(ShowIdentifierSelectorProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether this instance shows 
        /// the graph all mode selector.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance [should show graph all mode toggler]; otherwise, <c>false</c>.
        /// </value>
        public bool ShowGraphAllModeToggler
        {
            get
            {
                return (bool)GetValue(ShowGraphAllModeTogglerProperty);
            }

            set
            {
                this.SetValue(ShowGraphAllModeTogglerProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether this instance's identifier 
        /// locker is visible
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance shows the identifier locker; otherwise, <c>false</c>.
        /// </value>
        public bool ShowIdentifierLocker
        {
            get
            {
                return (bool)GetValue(ShowIdentifierLockerProperty);
            }

            set
            {
                this.SetValue(ShowIdentifierLockerProperty, value);
            }
        }
    }
}
