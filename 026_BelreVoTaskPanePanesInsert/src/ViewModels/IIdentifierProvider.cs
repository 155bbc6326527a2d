/*
 * Supplies an observable identifier list and a flag telling whether any exist.
 */
using System.Collections.ObjectModel;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
	public interface IIdentifierProvider
	{
		ObservableCollection<IdentifierViewModel> Identifiers { get; }
		bool HasIdentifiers { get; }
	}
}
