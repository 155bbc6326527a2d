/*
 * Disposable holder of argument names and their observable display view models, with flags for
 * visibility, editability, presence and disposal after use.
 */
using BelreVo.TaskPane.Lib;
using System.Collections.Generic;
using System.Collections.ObjectModel;
namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
	public interface IArgumentContainer : System.IDisposable
	{
		List<string> Names { get; }
		ObservableCollection<ArgumentInstanceViewModel> DisplayArguments { get; }
		void UseDefaultArguments();
		bool IsHidden { get; }
		bool IsEditable { get; }
		bool HasArguments { get; }
		bool DisposeWhenDone { get; }
	}
}
