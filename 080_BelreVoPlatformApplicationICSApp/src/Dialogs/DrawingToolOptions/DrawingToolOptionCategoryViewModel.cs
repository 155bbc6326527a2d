namespace BelreVo.Platform.Application.ICS.Application.Dialogs.DrawingToolOptions
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using BelreVo.Platform.Application.ICS.Application.Infrastructure;
    using BelreVo.Platform.Application.ICS.Application.Panes.Drawing;
    using BelreVo.Platform.Application.ICS.General.Composition;

    /// <summary>
    /// Provides a view perspective of a named collection of <see cref="DrawingToolOptionsViewModel"/> instances.
    /// </summary>
    public class DrawingToolOptionCategoryViewModel : ViewModelBase
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="DrawingToolOptionCategoryViewModel" /> class.
        /// </summary>
        /// <param name="services">The services provider.</param>
        /// <param name="name">The name.</param>
        /// <param name="options">The options.</param>
        /// <exception cref="System.ArgumentNullException">Parameter <paramref name="name" /> or <paramref name="options" /> are <c>null</c>.</exception>
        public DrawingToolOptionCategoryViewModel([UIServices] IServiceProvider services, string name, IEnumerable<ToolOptionViewModelBase> options) : base(services)
        {
            // Null is rejected for both arguments, but an empty name and an empty option list are
            // allowed.
            Contract.Requires(name != null, "name");
            Contract.Requires(options != null, "options");
            Name = name;
            // The options are copied into an array once, so a lazy sequence runs only one time and
            // later changes to the source don't alter the category.
            Options = options.ToArray();
        }

        /// <summary>
        /// Gets the name.
        /// </summary>
        /// <value>
        /// The name.
        /// </value>
        public string Name { get; private set; }

        /// <summary>
        /// Gets the options.
        /// </summary>
        /// <value>
        /// The options.
        /// </value>
        public IEnumerable<ToolOptionViewModelBase> Options { get; private set; }

        /// <summary>
        /// Used for Details drawing tools that have composite configurations but don't have a DrawingToolViewModel,
        /// rather this is a container for the standalone DrawingToolOptions
        /// </summary>
        public DrawingToolOptionsViewModel StandaloneCompositeOptionForDetailsDrawingTool { get; private set; }
    }
}
