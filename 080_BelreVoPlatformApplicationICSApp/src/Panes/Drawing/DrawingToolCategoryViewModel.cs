namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing
{
    #region Using Statements

    using System;

    using BelreVo.Platform.Application.ICS.Application.Infrastructure;
    using BelreVo.Platform.Application.ICS.Core;

    #endregion Using Statements

    /// <summary>
    /// ViewModel of <see cref="DrawingToolCategoryView"/>.
    /// </summary>
    public class DrawingToolCategoryViewModel : ViewModelBase
    {
        #region Fields and Constants

        #region Constants

        /// <summary>
        /// Name of the name property.
        /// </summary>
        public const string NamePropertyName = "Name";

        /// <summary>
        /// Name of the tools property.
        /// </summary>
        public const string ToolsPropertyName = "Tools";

        #endregion Constants

        #region Fields

        /// <summary>
        /// The name property.
        /// </summary>
        private readonly ObservableProperty<string> _Name;

        /// <summary>
        /// The tool collection.
        /// </summary>
        private readonly ObservableCollectionProperty<DrawingToolViewModel> _Tools;

        #endregion Fields

        #endregion Fields and Constants

        #region Properties

        /// <summary>
        /// Gets or sets Name.
        /// </summary>
        public string Name
        {
            get
            {
                return _Name.Value;
            }
            private set
            {
                _Name.Value = value;
            }
        }

        /// <summary>
        /// Gets the tool collection.
        /// </summary>
        public NotifyingReadOnlyObservableCollection<DrawingToolViewModel> Tools
        {
            get
            {
                return _Tools.Value;
            }
        }

        #endregion Properties

        #region Constructors

        /// <summary>
        /// Describes a <see cref="DrawingToolCategoryViewModel"/> view model.
        /// </summary>
        /// <param name="services"> The services. </param>
        /// <param name="name"> The name of this category. </param>
        public DrawingToolCategoryViewModel(IServiceProvider services, string name)
            : base(services)
        {
            // A null name is rejected up front so bindings on Name never see null from
            // construction.
            if (name == null)
            {
                throw new ArgumentNullException("name");
            }

            // Properties are created with the constant names so change notifications match the
            // binding paths.
            _Name = CreateProperty(NamePropertyName, name);
            // Tools starts empty; it is exposed read-only, so Add and Remove are the only way to
            // change it.
            _Tools = CreateCollection<DrawingToolViewModel>(ToolsPropertyName);
        }

        #endregion Constructors

        #region Methods

        #region Non-Static

        /// <summary>
        /// Public method for adding an item to the tool collection.
        /// </summary>
        /// <param name="tool">The <see cref="DrawingToolViewModel"/> to add.</param>
        public void Add(DrawingToolViewModel tool)
        {
            // Null tools are refused so the view never has to template an empty entry.
            if (tool == null)
            {
                throw new ArgumentNullException("tool");
            }

            // No duplicate check is made; adding the same tool twice shows it twice.
            _Tools.Add(tool);
        }

        /// <summary>
        /// Public method for removing an item from the tool collection.
        /// </summary>
        /// <param name="tool">The <see cref="DrawingToolViewModel"/> to remove.</param>
        public void Remove(DrawingToolViewModel tool)
        {
            // Null is refused for symmetry with Add, even though removing an absent tool simply
            // changes nothing.
            if (tool == null)
            {
                throw new ArgumentNullException("tool");
            }

            _Tools.Remove(tool);
        }

        #endregion Non-Static

        #endregion Methods
    }
}
