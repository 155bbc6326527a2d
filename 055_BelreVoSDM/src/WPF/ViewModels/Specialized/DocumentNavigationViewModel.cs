using System.Runtime.CompilerServices;
using DMUtilities;
using SDMUtilities.Models;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.WPF.ViewModels.Specialized
{
	/// <summary>
	/// Abstract class to represent a document navigation view model capable of displaying a document view bar to the user.
	///
	/// See <see cref="ChartDocumentNavigationViewModel"/> for an example.
	/// </summary>
	/// <seealso cref="DocumentSearchingViewModel"/>
	public abstract class DocumentNavigationViewModel : ViewModelBase
	{
		/// <summary>
		/// Gets the name of this DocumentNavigationViewModel. Default implementation returns the name of this base type.
		/// Derived class should override based on their requirement.
		/// </summary>
		public virtual string Name => nameof(DocumentNavigationViewModel);

		/// <summary>
		/// Constructor
		/// </summary>
		protected DocumentNavigationViewModel() {
		}
	}
}
