using System.Collections.ObjectModel;
using System.Threading.Tasks;

namespace BrataRex.TypeaheadSearch
{
    /// <summary>
    /// Interface used by the <see cref="TypeaheadSearchBox"/>. The search results provider should implement this interface.
    /// </summary>
    public interface ISearchResultsProvider
    {
        /// <summary>
        /// Results are replaced on each new query, not appended.
        /// </summary>
        ObservableCollection<object> SearchResults { get; }

        void CancelActiveSearch();

        /// <summary>
        /// Will be called from the UI every time the user types something.
        /// The call will ensure that only the latest query is executed.
        /// The implementation inside the ViewModel should override previous search results with the new ones.
        /// If the returned <see cref="Task"/> is null it will be ignored.
        /// The actual searching logic should return a UI updating <see cref="Task"/> when complete.
        /// </summary>
        Task SearchAsync(string query);
    }
}
