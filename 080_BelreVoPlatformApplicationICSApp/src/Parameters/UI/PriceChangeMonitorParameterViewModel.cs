using BelreVo.Platform.Application.ICS.Core;
namespace BelreVo.Platform.Application.ICS.Application.Parameters.UI
{
    /// <summary>
    /// View Model (UI Interface) to an underlying <see cref="PriceChangeMonitorParameter"/>.
    /// </summary>
    public class PriceChangeMonitorParameterViewModel : ParameterViewModel<PriceChangeMonitorParameter>
    {
        public PriceChangeMonitorParameterViewModel(System.IServiceProvider services, PriceChangeMonitorParameter parameter)
            : base(parameter, BelreVo.Platform.Application.ICS.Core.ServiceProviderExtensions.GetServiceOrThrow<IParameterRegistry>(services))
        {
            parameter.ForwardProperty(this, p => p.IsOpen, v => v.IsOpen, OnPropertyChanged);
        }

        /// <summary>
        /// Gets a value indicating whether this PriceChangeMonitorParameterViewModel is open.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this PriceChangeMonitorParameterViewModel is open; otherwise, <c>false</c>.
        /// </value>
        public bool IsOpen
        {
            get
            {
                return Parameter.IsOpen;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether [should open].
        /// </summary>
        /// <value>
        ///   <c>true</c> if [should open]; otherwise, <c>false</c>.
        /// </value>
        public bool ShouldOpen
        {
            get
            {
                return Parameter.ShouldOpen;
            }

            set
            {
                // The new value is written first, so a batched change is kept and applied later.
                Parameter.ShouldOpen = value;
                // The returned task is not awaited, so the setter returns before the apply
                // completes and any failure is not seen here.
                ApplyUnlessBatchingAsync();
            }
        }
    }
}
