/*
 * Window code-behind that hosts a BaseDialogViewModel taken from DataContext. It forwards OK,
 * Cancel, Apply and close-button clicks to the view model's hooks and turns a true result into
 * DialogResult. While the view model's CanClose is false, every close is vetoed. After loading,
 * the window publishes its native handle through Hwnd.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Interop;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs
{
	public partial class DialogShell
	{
		private BaseDialogViewModel _viewModel;

		/// <summary>
		/// Registered as a dependency property so the handle can be bound or read like any other
		/// WPF property.
		/// </summary>
		public static readonly DependencyProperty HwndProperty = DependencyProperty.Register("Hwnd", typeof(IntPtr), typeof(DialogShell));

		public IntPtr Hwnd
		{
			get
			{
                return (IntPtr)GetValue(HwndProperty);
			}
			private set
			{
				SetValue(HwndProperty, value);
			}
		}

		public DialogShell()
		{
			InitializeComponent();

			DataContextChanged += DataContextChangedEventHandler;
			Loaded += OnLoad;
		}

		/// <summary>
		/// This veto also blocks the close that setting DialogResult triggers. With no view model,
		/// closing is always allowed.
		/// </summary>
		protected override void OnClosing(CancelEventArgs e)
		{
			if (_viewModel != null && !_viewModel.CanClose)
			{
				e.Cancel = true;
			}
		}

		/// <summary>
		/// The native handle is read on Loaded, once the window has been shown.
		/// </summary>
		private void OnLoad(object sender, RoutedEventArgs e)
		{
			Hwnd = new WindowInteropHelper(this).Handle;
		}

		private void DataContextChangedEventHandler(object sender, DependencyPropertyChangedEventArgs args)
		{
			// A context that is not a BaseDialogViewModel becomes null, and OK, Cancel and close
			// then act without hooks.
			var newContext = args.NewValue as BaseDialogViewModel;
			_viewModel = newContext;
		}

		private void OKButton_Click(object sender, RoutedEventArgs args)
		{
			if (_viewModel == null || _viewModel.OnOkayClick() == true)
			{
				DialogResult = true;
			}
		}

		private void CancelButton_Click(object sender, RoutedEventArgs args)
		{
			if (_viewModel == null || _viewModel.OnCancelClick() == true)
			{
				DialogResult = false;
			}
		}

		private void ApplyButton_Click(object sender, RoutedEventArgs args)
		{
			if (_viewModel != null)
			{
				_viewModel.OnApplyClick();
			}
		}

		/// <summary>
		/// This shares OnCancelClick with Cancel, so one override covers both ways of dismissing.
		/// </summary>
		private void CloseButton_Click(object sender, RoutedEventArgs args)
		{
			if (_viewModel == null || _viewModel.OnCancelClick() == true)
			{
				DialogResult = false;
			}
		}
		
		private void WindowTitleBar_MouseLeftButtonDown(object sender, RoutedEventArgs args)
		{
			DragMove();
		}
	}
}
