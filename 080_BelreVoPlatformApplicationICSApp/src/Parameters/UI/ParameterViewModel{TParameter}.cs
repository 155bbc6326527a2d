namespace BelreVo.Platform.Application.ICS.Application.Parameters.UI
{
    using System.Diagnostics.Contracts;

    /// <summary>
    /// View Model (UI Interface) to an underlying <see cref="ApplicationParameter"/> of a specific type.
    /// </summary>
    /// <typeparam name="TParameter">The type of the parameter.</typeparam>
    public class ParameterViewModel<TParameter> : ParameterViewModel
        where TParameter : ApplicationParameter
    {
        /// <summary>
        /// Gets the parameter.
        /// </summary>
        /// <value>
        /// The parameter.
        /// </value>
        protected new TParameter Parameter => ((TParameter)base.Parameter);

        /// <summary>
        /// Initializes a new instance of the <see cref="ParameterViewModel{TParameter}"/> class.
        /// </summary>
        /// <param name="parameter">The parameter.</param>
        /// <param name="registry">The registry.</param>
        protected ParameterViewModel(TParameter parameter, IParameterRegistry registry)
            : base(parameter, registry)
        {
            // These repeat the base preconditions so callers of this constructor see the contract
            // directly.
            Contract.Requires(parameter != null);
            Contract.Requires(registry != null);
        }
    }
}
