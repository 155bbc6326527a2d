/*
 * Holds the state a dialog window binds to (title, size, content border flags, OK and Apply button
 * state, whether closing is allowed, and a footer error text) as observable properties created in
 * the constructor with defaults. It also offers overridable hooks for OK, Cancel and Apply.
 * DialogShell reads CanClose when its window closes and calls these hooks from its buttons. A true
 * result from OnOkayClick or OnCancelClick lets the shell set DialogResult and close, while false
 * keeps the dialog open. Subclasses change defaults such as Width and Height in their own
 * constructors, which run after this one.
 */
using System;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs
{
	public class BaseDialogViewModel: ViewModelBase
	{
		private readonly ObservableProperty<string> _title;
		private readonly ObservableProperty<double> _width;
		private readonly ObservableProperty<double> _height;
		private readonly ObservableProperty<bool> _isContentBorderColorEnabled;
		private readonly ObservableProperty<bool> _isContentBorderPaddingEnabled;
		private readonly ObservableProperty<bool> _okEnabled;
		private readonly ObservableProperty<bool> _canClose;
		private readonly ObservableProperty<bool> _applyVisible;
		private readonly ObservableProperty<bool> _applyEnabled;
		private readonly ObservableProperty<string> _dialogFooterError;

		public string Title 
		{
			get
			{
				return _title.Value;
			}
			// Only subclasses can change the title; the view can only read it.
			protected set
			{
				_title.Value = value;
			}
		}

		public double Width
		{
			get
			{
				return _width.Value;
			}
			set
			{
				_width.Value = value;
			}
		}

		public double Height
		{
			get
			{
				return _height.Value;
			}
			set
			{
				_height.Value = value;
			}
		}

		public bool IsContentBorderColorEnabled
		{
			get
			{
				return _isContentBorderColorEnabled.Value;
			}
			set
			{
				_isContentBorderColorEnabled.Value = value;
			}
		}

		public bool IsContentBorderPaddingEnabled
		{
			get
			{
				return _isContentBorderPaddingEnabled.Value;
			}
			set
			{
				_isContentBorderPaddingEnabled.Value = value;
			}
		}

		public bool OkEnabled
		{
			get
			{
				return _okEnabled.Value;
			}
			set
			{
				_okEnabled.Value = value;
			}
		}

		public bool CanClose
		{
			get
			{
				return _canClose.Value;
			}
			set
			{
				_canClose.Value = value;
			}
		}

		public bool ApplyVisible
		{
			get
			{
				return _applyVisible.Value;
			}
			set
			{
				_applyVisible.Value = value;
			}
		}

		public bool ApplyEnabled
		{
			get
			{
				return _applyEnabled.Value;
			}
			set
			{
				_applyEnabled.Value = value;
			}
		}

		public string DialogFooterError
		{
			get
			{
				return _dialogFooterError.Value;
			}
			set
			{
				_dialogFooterError.Value = value;
			}
		}

		/// <summary>
		/// Returning false keeps the dialog open, because DialogShell sets DialogResult only when
		/// this returns true.
		/// </summary>
		public virtual bool OnOkayClick()
		{
			return true;
		}

		/// <summary>
		/// DialogShell calls this for both the Cancel button and the title bar close button.
		/// </summary>
		public virtual bool OnCancelClick()
		{
			return true;
		}

		/// <summary>
		/// Does nothing by default, and the shell never closes the dialog after Apply.
		/// </summary>
		public virtual void OnApplyClick()
		{
		}

		/// <summary>
		/// Each name passed to CreateProperty matches the name of the property that wraps it.
		/// Defaults: a 300 by 300 size, OK enabled, Apply hidden but enabled, closing allowed, an
		/// empty footer error and both border flags on.
		/// </summary>
		public BaseDialogViewModel(IServiceProvider services) : base(services)
		{
			_title = CreateProperty("Title", IcsApplicationStrings.InteractiveChartingDefaultDialogTitle);
			_width = CreateProperty("Width", 300.0);
			_height = CreateProperty("Height", 300.0);
			_okEnabled = CreateProperty("OkEnabled", true);
			_applyVisible = CreateProperty("ApplyVisible", false);
			_applyEnabled = CreateProperty("ApplyEnabled", true);
			_canClose = CreateProperty("CanClose", true);
			_dialogFooterError = CreateProperty("DialogFooterError", string.Empty);
			_isContentBorderColorEnabled = CreateProperty("IsContentBorderColorEnabled", true);
			_isContentBorderPaddingEnabled = CreateProperty("IsContentBorderPaddingEnabled", true);
		}
	}
}
