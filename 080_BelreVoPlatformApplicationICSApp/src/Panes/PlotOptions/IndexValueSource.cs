/*
 * Gives index value sources a read-only display description, kept in a property that the base view
 * model creates, and a DataModePropertyChanged event that subclasses raise through
 * OnDataModePropertyChanged; the primary identifier source takes its description from a resource
 * label.
 */
namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
	using System;
	using BelreVo.Platform.Application.ICS.Application.Infrastructure;
	using BelreVo.Platform.Application.ICS.Core;

	public abstract class IndexValueSourceViewModel : ViewModelBase
	{
		public const string DescriptionPropertyName = "Description";

		private readonly ObservableProperty<string> _Description;

		public string Description
		{
			get { return this._Description.Value; }
		}

		protected IndexValueSourceViewModel(IServiceProvider services, string description)
			: base(services)
		{
			this._Description = base.CreateProperty<string>(DescriptionPropertyName, description);
		}

		public event EventHandler DataModePropertyChanged;

		protected virtual void OnDataModePropertyChanged()
		{
			// The handler is copied to a local first so that an unsubscribe between the null check
			// and the call cannot leave the call on null.
			EventHandler handler = this.DataModePropertyChanged;
			if (handler != null)
			{
				handler(this, EventArgs.Empty);
			}
		}
	}

	public class PrimaryIdentifierIndexValueSourceViewModel : IndexValueSourceViewModel
	{
		public PrimaryIdentifierIndexValueSourceViewModel(IServiceProvider services)
			: base(services, PlotOptionsResources.PrimaryIdentifierIndexValueSourceLabel)
		{ }
	}
}
