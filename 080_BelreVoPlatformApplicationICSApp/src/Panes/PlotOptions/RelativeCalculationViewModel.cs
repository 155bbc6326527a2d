/*
 * Holds a relative calculation's description as a view model; the text is fixed at construction,
 * kept in a property the base view model creates under DescriptionPropertyName, and exposed only
 * through a getter.
 */
namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
	using System;
	using BelreVo.Platform.Application.ICS.Application.Infrastructure;
	using BelreVo.Platform.Application.ICS.Core;

	public class RelativeCalculationViewModel : ViewModelBase
	{
		public const string DescriptionPropertyName = "Description";

		private readonly ObservableProperty<string> _Description;

		public RelativeCalculationViewModel(IServiceProvider services, string description)
			: base(services)
		{
			_Description = this.CreateProperty(DescriptionPropertyName, description);
		}

		public string Description
		{
			get { return this._Description.Value; }
		}
	}
}
