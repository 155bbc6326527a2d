/*
 * Holds the text and severity shown in an information bar. Changing the severity also notifies the
 * three level flags so bound views refresh, and ShowMessage sets both values before asking the
 * window that owns this view model to show the bar.
 */
using BelreVo.SDM.WPF.ViewModels;
using SDMUtilities.Models;

namespace BelreVo.SDM.WPF.ViewModels.Specialized
{
	/// <summary>
	/// View model for <see cref="Controls.Specialized.InformationBar"/>
	/// </summary>
	public class InformationBarViewModel : SdmViewModelBase
	{
		private SdmInfoBarType _infoType;
		private string _message;
		private bool _shouldShowInformationBar;

		public InformationBarViewModel(SdmWindowViewModel sdmWindowViewModel) : base(sdmWindowViewModel)
		{
		}

		public SdmInfoBarType InfoType {
			get => _infoType;
			set
			{
				_infoType = value;
				OnPropertyChanged("InfoType");
				// The level flags are computed from InfoType and have no setters, so their change
				// notices must be raised here.
				OnPropertyChanged("IsInfoLevel");
				OnPropertyChanged("IsWarningLevel");
				OnPropertyChanged("IsErrorLevel");
			}
		}

		public string Message {
			get => _message;
			set
			{
				_message = value;
				OnPropertyChanged("Message");
			}
		}

		public bool IsInfoLevel => InfoType == SdmInfoBarType.Info;
		public bool IsWarningLevel => InfoType == SdmInfoBarType.Warning;
		public bool IsErrorLevel => InfoType == SdmInfoBarType.Error;

		public void ShowMessage(string msg, SdmInfoBarType type)
		{
			Message = msg;
			InfoType = type;
			// Runs after both properties are set, so the bar opens with the new text and level.
			AppEnvironment.Instance.GetWindowFromViewModel(SdmWindowViewModel).ShowMessage(this);
		}
	}
}
