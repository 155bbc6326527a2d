using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using System.Diagnostics.Contracts;
using System.Windows.Input;

#nullable disable
namespace BelreVo.Platform.Application.ICS.Application.Parameters.UI;

/// <summary>
/// Represents a selectable currency item.
/// </summary>
public abstract class CurrencyItemViewModel : ObservableBase
{
	private readonly string _code;

	private readonly string _name;

	private bool _isSelected;

	/// <summary>
	/// Gets the currency code.
	/// </summary>
	public string Code => _code;

	/// <summary>
	/// Gets the currency name.
	/// </summary>
	public string Name => _name;

	/// <summary>
	/// Gets a value indicating whether this instance is selected.
	/// </summary>
	public bool IsSelected
	{
		get
		{
			return _isSelected;
		}
		// Only derived items can change the selection, for example when applying or when the model
		// reports a change.
		protected set
		{
			SetProperty(ref _isSelected, value, "IsSelected");
		}
	}

	/// <summary>
	/// Gets the apply command.
	/// </summary>
	public ICommand ApplyCommand => new StrongRelayCommand(Apply);

	/// <summary>
	/// Initializes a new instance of the <see cref="T:BelreVo.Platform.Application.ICS.Application.Parameters.UI.CurrencyItemViewModel" /> class.
	/// </summary>
	/// <param name="code">The currency code.</param>
	/// <param name="name">The currency name.</param>
	public CurrencyItemViewModel(string code, string name)
	{
		// Code and name must not be null; each item fixes both at construction.
		Contract.Requires(code != null);
		Contract.Requires(name != null);
		_code = code;
		_name = name;
	}

	/// <summary>
	/// Applies this instance's change to the model.
	/// </summary>
	protected abstract void Apply();
}
