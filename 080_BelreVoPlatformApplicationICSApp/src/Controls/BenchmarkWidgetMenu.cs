/*
 * Holds a tree of menu entries as dependency objects, so UI menu items bound to them, with the
 * entry as their data context, follow changes to name, checkability, checked state, command and
 * parameter. A menu owns a top-level list, and each entry owns a list of its children.
 */
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Input;

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
	class BenchmarkWidgetMenu : DependencyObject
	{
		/// <summary>
		/// Getter-only, so the list is created once in the constructor; callers add to it rather
		/// than replace it.
		/// </summary>
		public ObservableCollection<BenchmarkWidgetMenuItem> Items { get; }

		public BenchmarkWidgetMenu()
		{
			Items = new ObservableCollection<BenchmarkWidgetMenuItem>();
		}
	}

	class BenchmarkWidgetMenuItem : DependencyObject
	{
		public static readonly DependencyProperty NameProperty
			= DependencyProperty.Register("Name", typeof(string), typeof(BenchmarkWidgetMenuItem));

		public string Name
		{
			get => (string)GetValue(NameProperty);
			set => SetValue(NameProperty, value);
		}

		public static readonly DependencyProperty IsCheckableProperty
			= DependencyProperty.Register("IsCheckable", typeof(bool), typeof(BenchmarkWidgetMenuItem));

		public bool IsCheckable
		{
			get => (bool) GetValue(IsCheckableProperty);
			set => SetValue(IsCheckableProperty, value);
		}

		/// <summary>
		/// The widget binds the UI item's checked state one way from this property, so toggling
		/// writes here and the UI follows.
		/// </summary>
		public static readonly DependencyProperty IsCheckedProperty
			= DependencyProperty.Register("IsChecked", typeof(bool), typeof(BenchmarkWidgetMenuItem));

		public bool IsChecked
		{
			get => (bool)GetValue(IsCheckedProperty);
			set => SetValue(IsCheckedProperty, value);
		}

		public static readonly DependencyProperty CommandProperty
			= DependencyProperty.Register("Command", typeof(ICommand), typeof(BenchmarkWidgetMenuItem));

		public ICommand Command
		{
			get => (ICommand)GetValue(CommandProperty);
			set => SetValue(CommandProperty, value);
		}

		/// <summary>
		/// Typed as object so any value fits; a dynamic benchmark entry carries its identifier
		/// together with this entry.
		/// </summary>
		public static readonly DependencyProperty CommandParameterProperty
			= DependencyProperty.Register("CommandParameter", typeof(object), typeof(BenchmarkWidgetMenuItem));

		public object CommandParameter
		{
			get => GetValue(CommandParameterProperty);
			set => SetValue(CommandParameterProperty, value);
		}

		/// <summary>
		/// Never null, because the constructor creates it.
		/// </summary>
		public System.Collections.ObjectModel.ObservableCollection<BenchmarkWidgetMenuItem> Children { get; }

		public BenchmarkWidgetMenuItem()
		{
			Children = new System.Collections.ObjectModel.ObservableCollection<BenchmarkWidgetMenuItem>();
		}
	}
}
