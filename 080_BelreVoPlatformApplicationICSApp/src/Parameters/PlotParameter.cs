using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    /// <summary>
    /// Base for parameters that act on a single plot rather than a whole chart; the descriptor's
    /// scope must be Plot.
    /// </summary>
    public abstract class PlotParameter : ApplicationParameter
    {
        private readonly PlotProxy _plot;

        /// <summary>
        /// Gets the plot's proxy
        /// </summary>
        public PlotProxy Plot { get { return _plot; } }

        /// <summary>
        /// Initializes a new instance of the <see cref="PlotParameter"/> class with the given arguments.
        /// </summary>
        /// <param name="descriptor">The descriptor.</param>
        /// <param name="plot">The plot to adjust.</param>
        protected PlotParameter(ApplicationParameterDescriptor descriptor, PlotProxy plot)
            : base(descriptor, plot)
        {
            Contract.Requires(descriptor != null);
            Contract.Requires(plot != null);
            Contract.Requires(descriptor.Scope == ParameterScope.Plot);

            // Kept alongside the base class so Plot can be exposed as a PlotProxy without a cast.
            _plot = plot;
        }
    }
}
