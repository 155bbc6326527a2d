namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing
{
    #region Using Statements

    using System;
    using System.Threading.Tasks;

    using BelreVo.Platform.Application.ICS.Application.Infrastructure;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.Model.Proxies;

    #endregion Using Statements

    /// <summary>
    /// The base class (MVVM ViewModel) for the options pane of drawing tools
    /// in the ICS Workstation.
    /// </summary>
    public abstract class DrawingToolOptionsViewModel : ViewModelBase
    {
        #region Properties

        #region Computed

        /// <summary>
        /// Gets whether or not the "Apply" button should be enabled.
        /// </summary>
        public bool IsReady
        {
            // Backed by an observable property, so the Apply button's enabled state updates when a
            // subclass sets it.
            get { return _IsReady.Value; }
            protected set { _IsReady.Value = value; }
        }

        #endregion Computed

        #endregion Properties
      
        #region Fields and Constants

        #region Constants

        /// <summary>
        /// Name of the <see cref="IsReady"/> property.
        /// </summary>
        public const string IsReadyPropertyName = "IsReady";

        #endregion Constants

        #region Fields

        private readonly ObservableProperty<bool> _IsReady;

        #endregion Fields

        #endregion Fields and Constants

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="DrawingToolOptionsViewModel"/> class.
        /// </summary>
        /// <param name="services">The <see cref="IServiceProvider"/> that is needed to make this object work.</param>
        public DrawingToolOptionsViewModel(IServiceProvider services)
            : base(services)
        {
            // Starts false, so Apply stays disabled until a subclass marks the options ready.
            _IsReady = CreateProperty(IsReadyPropertyName, false);
        }

        #endregion Constructors

        #region Functions

        #region Abstract

        /// <summary>
        /// Applies the options.
        /// </summary>
        public abstract Task ApplyAsync();

        #endregion Abstract

        #endregion Functions
    }
}
