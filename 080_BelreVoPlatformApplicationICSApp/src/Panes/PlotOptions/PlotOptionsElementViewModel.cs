namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
	using System;
	using BelreVo.Platform.Application.ICS.Application.Infrastructure;
	using BelreVo.Platform.Application.ICS.Core;

	/// <summary>
	/// The base class for a view model which represents some part of a chart's plot area; plot, series group, or series
	/// </summary>
	public class PlotOptionsElementViewModel : ViewModelBase
	{
		private readonly IPlotOptionsViewModelFactory _ViewModelFactory;

		/// <summary>
		/// The factory which produces view models this view model
		/// </summary>
		protected IPlotOptionsViewModelFactory ViewModelFactory
		{
			get { return this._ViewModelFactory; }
		}

		/// <summary>
		/// Creates a new instance of <see cref="PlotOptionsElementViewModel"/> with the given services
		/// </summary>
		/// <param name="services">A collection of services that this class can use</param>
		protected PlotOptionsElementViewModel(IServiceProvider services)
			: base(services)
		{
			// The factory is resolved once at construction and cached, so every derived element
			// builds its children through the same instance.
			this._ViewModelFactory = this.Services.GetService<IPlotOptionsViewModelFactory>();
			// Failing here means an element can never exist without a factory. The exception names
			// "services" because that is the argument that lacked it.
			if (this._ViewModelFactory == null)
			{
				throw new ArgumentException("View model factory is a required service", "services");
			}
		}
	}
}
