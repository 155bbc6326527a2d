/*
 * Supplies the WPF command and view-model plumbing for the report option dialogs. RelayCommand
 * wraps delegates as ICommand, and DlgOption_ViewModel exposes lazily created commands for the
 * wizard buttons. Each command routes a button id into OnWizardButton, which records the id, sets
 * bIsValid and closes the window passed as the command parameter. ReportOpt carries the keyword
 * and active cell read from an options dictionary, and InvokeMode is a bag of flags for how a
 * dialog is invoked.
 */
using Newtonsoft.Json;
using QuickReportUI;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Windows;
using System.Runtime.CompilerServices;
using System.ComponentModel;
using System.Windows.Input;

namespace BelreVo.QRLib.Report
{
	internal class RelayCommand : ICommand
	{
		private readonly Action<object> _execute;
		private readonly Predicate<object> _canExecute;

		public RelayCommand(Action<object> execute) : this(execute, null)
		{
		}

		public RelayCommand(Action<object> execute, Predicate<object> canExecute)
		{
			if (execute == null)
			{
				throw new ArgumentNullException("execute");
			}
			_execute = execute;
			_canExecute = canExecute;
		}

		[DebuggerStepThrough]
		public bool CanExecute(object parameter)
		{
			// With no predicate the command is always enabled.
			return _canExecute == null ? true : _canExecute(parameter);
		}

		/// <summary>
		/// Hooks into CommandManager.RequerySuggested, so WPF re-evaluates CanExecute on its own
		/// input events rather than this class raising the event itself.
		/// </summary>
		public event EventHandler CanExecuteChanged
		{
			add { CommandManager.RequerySuggested += value; }
			remove { CommandManager.RequerySuggested -= value; }
		}

		public void Execute(object parameter)
		{
			_execute(parameter);
		}
	}

	internal class InvokeMode
	{
		public bool ShowDlg { get; set; }
		public bool Property { get; set; }
		public bool Control { get; set; }
		public bool EditMta { get; set; }
		public bool FirstDlg { get; set; }
		public bool SecondDlg { get; set; }
		public bool Update { get; set; }
		public bool GetOptFromDlg { get; set; }
		public bool DlgOnly { get; set; } // Control - DlgOnly 
		public bool MultipleArea { get; set; }
		public bool MainmenuFallback { get; set; }
		public bool UpdateIdentifier { get; set; }
		public bool UpdateOnProperty { get; set; }
		public bool XReport { get; set; }
		public bool InitJson { get; set; }
	}

	internal class DlgOption_ViewModel : INotifyPropertyChanged
	{
		protected ReportOpt reportOpt;
		public InvokeMode invokeMode { get; set; }

		public DlgOption_ViewModel(ReportOpt reportOpt_, InvokeMode invokeMode_)
		{
			reportOpt = reportOpt_;
			invokeMode = invokeMode_;
			bIsValid = false;
		}

		public string stClickedId { get; set; }

		private RelayCommand _CancelDialog;
		public ICommand CancelDialog
		{
			get
			{
				// Each command is created on first access and cached, so bindings always get the
				// same instance.
				if (_CancelDialog == null)
				{
					_CancelDialog = new RelayCommand(
						(param) => this.OnWizardButton(param, "IDCANCEL"));
				}
				return _CancelDialog;
			}
		}

		private RelayCommand _HelpDialog;
		public ICommand HelpDialog
		{
			get
			{
				if (_HelpDialog == null)
				{
					_HelpDialog = new RelayCommand(
						(param) => this.OnWizardButton(param, "IDM_HELP"));
				}
				return _HelpDialog;
			}
		}

		private RelayCommand _PrevDialog;
		public ICommand PrevDialog
		{
			get
			{
				if (_PrevDialog == null)
				{
					_PrevDialog = new RelayCommand(
						(param) => this.OnWizardButton(param, "IDM_PREV"));
				}
				return _PrevDialog;
			}
		}

		private RelayCommand _NextDialog;
		public ICommand NextDialog
		{
			get
			{
				if (_NextDialog == null)
				{
					_NextDialog = new RelayCommand(
						(param) => this.OnWizardButton(param, "IDM_NEXT"));
				}
				return _NextDialog;
			}
		}

		private RelayCommand _MARDialog;
		public ICommand MARDialog
		{
			get
			{
				if (_MARDialog == null)
				{
					_MARDialog = new RelayCommand(
						(param) => this.OnWizardButton(param, "IDM_MULTIPLEAREA"));
				}
				return _MARDialog;
			}
		}

		private RelayCommand _EndDialog;
		public ICommand EndDialog
		{
			get
			{
				if (_EndDialog == null)
				{
					_EndDialog = new RelayCommand(
						(param) => this.OnWizardButton(param, "IDM_END"));
				}
				return _EndDialog;
			}
		}

		/// <summary>
		/// Records the clicked id first, even for ids the switch does not know. Help opens the
		/// configured link through the shell and leaves the window open. Cancel marks the result
		/// invalid, while Prev, Next, Multiple Area and End mark it valid, and these five then
		/// close the window.
		/// </summary>
		public virtual void OnWizardButton(object sender, string stClickedId_)
		{
			stClickedId = stClickedId_;

			switch (stClickedId)
			{
				case "IDM_HELP":
					if (HelpLink != "")
					{
						ProcessStartInfo startInfo = new ProcessStartInfo(HelpLink);
						Process.Start(startInfo);
					}
					return;
				case "IDCANCEL":
					bIsValid = false;
					break;
				case "IDM_PREV":
				case "IDM_NEXT":
				case "IDM_MULTIPLEAREA":
				case "IDM_END":
					bIsValid = true;
					break;
				default:
					return;
			}
			// The commands pass their CommandParameter as sender, so the window only closes when
			// the binding supplies the Window itself.
			if (sender is Window)
				(sender as Window).Close();
		}

		public bool bIsValid { get; set; }

		public virtual void OnUniniDlg()
		{
		}

		public string HelpLink
		{
			get
			{
				// Subclasses choose the configuration key by overriding HelpLinkKeyword. A missing
				// setting yields an empty link, which the Help button skips.
				return Repository.Instance.GetConfig(HelpLinkKeyword(), "");
			}
		}
		public virtual string HelpLinkKeyword()
		{
			return "";
		}

		protected virtual void OnPropertyChanged(string propertyName)
		{
			// only raise the event if someone is listening
			if (this.PropertyChanged != null)
			{
				var arg = new PropertyChangedEventArgs(propertyName);
				this.PropertyChanged(this, arg);
			}
		}

		#region INotifyPropertyChanged Members

		public event PropertyChangedEventHandler PropertyChanged;

		#endregion
	}

	internal class ReportOpt
	{
		/// <summary>
		/// Both keys must be present, since the dictionary indexer throws KeyNotFoundException
		/// otherwise.
		/// </summary>
		public void Init(Dictionary<string, string> opt)
		{
			keyword = opt["keyword"];
			activecell = opt["activecell"];
		}

		/// <summary>
		/// Keyword and active cell are excluded from JSON, so of this class's own properties only
		/// usefuelservice is serialized.
		/// </summary>
		[JsonIgnore]
		public string keyword { get; set; }
		public bool usefuelservice { get; set; }
		[JsonIgnore]
		public string activecell { get; set; }		
	}
}
