/*
 * Builds and shows Windows Forms dialogs, both modal and non-modal. CustomDialog is the static
 * entry point. Each Show method normalizes button labels and indices through ValidateBtnSettings
 * and builds a BasicDialog or CheckBoxDialog. Modal dialogs then go to SetParentAndDisplayDialog,
 * which gives the dialog an owner window and restores keyboard focus afterwards.
 * KnowledgeBaseDialog fills its label through the KnowledgeBaseHelper singleton, which fetches a
 * JSON map from error IDs to help URLs once and turns the matching URLs into clickable links. The
 * toast variant is non-modal, closes itself on a timer and reports its result through a callback.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using BelreVo.Interop.CustomDialogBox;

namespace BelreVo.Utilities.Atlas
{
	/// <summary>
	/// Singleton that formats knowledge-base error text. Its state is the URL map fetched in the
	/// constructor plus the fixed error map, and neither changes afterwards. A failed fetch
	/// therefore leaves every dialog without links for the rest of the process.
	/// </summary>
	class KnowledgeBaseHelper
	{
		/// <summary>
		/// Title and message pair for one error; both are set only by the constructor.
		/// </summary>
		private class ErrorInfo
		{
			public string ErrorMsg { get; private set; }
			public string ErrorTitle { get; private set; }
			public ErrorInfo(string errorTitleArg, string errorMsgArg)
			{
				ErrorMsg = errorMsgArg;
				ErrorTitle = errorTitleArg;
			}
		}

		/// <summary>
		/// Supplies the one title shared by every entry in _errorMap, so only the message differs
		/// per error.
		/// </summary>
		private class OfficeIntegrationErrorInfo : ErrorInfo
		{
			public OfficeIntegrationErrorInfo(string errorMsgArg) : base("BelreVo Office Integration Error", errorMsgArg)
			{
			}
		}
	
		/// <summary>
		/// Built by the static initializer, which runs once per process, so the online map is
		/// requested at most once.
		/// </summary>
		static readonly KnowledgeBaseHelper Instance = new KnowledgeBaseHelper();
		/// <summary>
		/// Parsed JSON object keyed by error ID strings. It is null when the fetch or parse failed,
		/// and GetUrlFromErrId treats that as an empty map.
		/// </summary>
		readonly Newtonsoft.Json.Linq.JObject _knowledgeBaseUrls;
		/// <summary>
		/// Built-in message for each error. An enum value missing here makes the Dictionary indexer
		/// throw KeyNotFoundException in GetErrorCaption, and in SetDialogBoxLabel when no custom
		/// message is given.
		/// </summary>
		private readonly Dictionary<KNOWLEDGE_BASE_ERROR,ErrorInfo> _errorMap = new Dictionary<KNOWLEDGE_BASE_ERROR, ErrorInfo>()
		{
			{KNOWLEDGE_BASE_ERROR.KBE_ATLAS_EXCEL_ADD_IN_INIT_ERROR, new OfficeIntegrationErrorInfo("Error processing sheet sheet1. Unknown error 0x800A03EC.")},
			{KNOWLEDGE_BASE_ERROR.KBE_ATLAS_EXCEL_ADD_IN_INIT_FAILURE, new OfficeIntegrationErrorInfo("Unable to initialize the BelreVo Add-in FDSXL32.XLL.")},
			{KNOWLEDGE_BASE_ERROR.KBE_SETTINGS_INFRA_MISSING_ERROR, new OfficeIntegrationErrorInfo("The AtlasSettings infrastructure is not available because there is a communication error.  As a result, customizations cannot be made at this time.")},
			{KNOWLEDGE_BASE_ERROR.KBE_SETTINGS_INFRA_MISSING_TIMEOUT, new OfficeIntegrationErrorInfo("The AtlasSettings infrastructure is not available because the BelraFen.exe process took too long to launch.  As a result, customizations cannot be made at this time.")},
			{KNOWLEDGE_BASE_ERROR.KBE_UNSUPPORTED_NET_VERSION, new OfficeIntegrationErrorInfo("This machine is not running a BelreVo supported version of Microsoft .NET Framework. Without a supported Microsoft .NET Framework version, some BelreVo functionality will be unusable or may result in undesirable behavior.")}
		};
		
		private KnowledgeBaseHelper()
		{
			_knowledgeBaseUrls = ParseOnlineJsonResource();
		}

		public static KnowledgeBaseHelper GetInstance { get { return Instance; } }

		/// <summary>
		/// Requests the mapping file through the data-service Executor and parses the body as a
		/// JSON object. An unsuccessful response, an exception during the request, or text that is
		/// not a JSON object is logged and returns null rather than throwing. Constructing the
		/// singleton therefore never fails on this step.
		/// </summary>
		static Newtonsoft.Json.Linq.JObject ParseOnlineJsonResource()
		{
			try
			{
				var fileExecutor = new BelreVo.Interop.DataService.Executor();
				var request = fileExecutor.CreateRequest(FileServiceName, ResourceFileLocation);
				var response = fileExecutor.Execute(request);
				if (!response.RequestSucceeded())
				{
					Log.Error($"Requesting knowledge-base url mapping file through WFS failed. Status: {response.StatusText}(Status code: {response.StatusCode})");
					return null;
				}
				return Newtonsoft.Json.Linq.JObject.Parse(response.DataAsString);
			}
			catch (Exception e)
			{
				Log.Error("Error parsing on-line resource, received through Workstation File Service, for knowledge-base urls . The exception message: " + e.Message);
				return null;
			}
		}

		/// <summary>
		/// Looks up a URL by key; for example, the enum value 5 is looked up as "5". Returns an
		/// empty string, never null, when there is no map or no such key. Only the missing key is
		/// logged, because a missing map was already logged during the fetch.
		/// </summary>
		string GetUrlFromErrId(string errorId)
		{
			if (_knowledgeBaseUrls == null)
			{
				return string.Empty;
			}
			if (_knowledgeBaseUrls[errorId] == null)
			{
				Log.Error("Knowledge-base url mapping does not exist for errorId - "+errorId+" in the on-line resource");
				return string.Empty;
			}
			return _knowledgeBaseUrls[errorId].ToString();
		}

		/// <summary>
		/// Builds the label text in a fixed order, with a blank line between parts: message,
		/// optional details URL line, error ID line, optional support URL line. When the label is a
		/// LinkLabel, the two URLs are made clickable by computing their character offsets in that
		/// text. Any change to the appended strings must keep those offsets in step.
		/// </summary>
		public void SetDialogBoxLabel(Label label, KNOWLEDGE_BASE_ERROR errorEnum, string customMessage)
		{
			// A null or empty custom message falls back to the built-in message for the enum.
			var errorMessage = string.IsNullOrEmpty(customMessage) ? _errorMap[errorEnum].ErrorMsg : customMessage;
			var errorId = (int)errorEnum;
			var moreDetailsUrl = GetUrlFromErrId(errorId.ToString());
			// The support link lives in the same map under a fixed key instead of an error ID.
			var supportUrl = GetUrlFromErrId(ErrIdForSupportUrl);
			var sb = new StringBuilder(errorMessage);
			if (moreDetailsUrl.Length != 0)
			{
				sb.Append(Environment.NewLine + Environment.NewLine + KnowledgeBaseUrlPrefix +moreDetailsUrl +".");
			}
			sb.Append(Environment.NewLine + Environment.NewLine +FurtherAssistanceMsg + errorId +".");
			if (supportUrl.Length != 0)
			{
				// SupportUrlPrefix has no trailing space, so one is added here.
				sb.Append(Environment.NewLine + Environment.NewLine + SupportUrlPrefix + " " + supportUrl +".");
			}
			label.Text = sb.ToString();
			var linkLabel = label as LinkLabel;
			if (linkLabel == null)
				return;
			linkLabel.LinkBehavior = LinkBehavior.SystemDefault;
			// Existing links are removed so only the URL ranges added below are clickable.
			linkLabel.Links.Clear();
			if (string.Empty != moreDetailsUrl)
				linkLabel.Links.Add(errorMessage.Length + KnowledgeBaseUrlPrefix.Length + 2*Environment.NewLine.Length, moreDetailsUrl.Length, moreDetailsUrl);
			if (string.Empty != supportUrl)
				linkLabel.Links.Add(label.Text.Length - supportUrl.Length - 1, supportUrl.Length, supportUrl);
		}
		
		public string GetErrorCaption(KNOWLEDGE_BASE_ERROR errorEnum)
		{
			// For example "BelreVo Office Integration Error (EID5)" when the enum value is 5.
			return _errorMap[errorEnum].ErrorTitle + " (EID" + (int)errorEnum + ")";
		}
		
		private const string KnowledgeBaseUrlPrefix = "For details regarding the issue and resolution, please visit ";
		private const string FurtherAssistanceMsg = "For further assistance, please contact your internal IT department or BelreVo Support and provide the BelreVo representative with Error ID ";
		private const string SupportUrlPrefix = "For BelreVo Support details, please visit";
		private const string FileServiceName = "WorkstationFiles";
		private const string ResourceFileLocation = "atlas/kblinks.txt";
		private const string ErrIdForSupportUrl = "0000";
	}

	/// <summary>
	/// Modal error dialog whose caption and body come from KnowledgeBaseHelper. The base receives
	/// an empty caption and message because the constructor replaces both.
	/// </summary>
	class KnowledgeBaseDialog : BasicDialog
	{
		public KnowledgeBaseDialog(KNOWLEDGE_BASE_ERROR errorEnum, string[] btnLabel, string customMessage)
			: base("", "", btnLabel, IconType.Error, 0, 0, true, false, false)
		{
			// A height of 0 leaves the height unlimited while the width is capped at 600 pixels.
			label1.MaximumSize = new Size(600, 0);
			Text = KnowledgeBaseHelper.GetInstance.GetErrorCaption(errorEnum);
			KnowledgeBaseHelper.GetInstance.SetDialogBoxLabel(label1, errorEnum, customMessage);
			toolTip1.SetToolTip(label1, string.Empty);
		}

		/// <summary>
		/// Handles clicks on the links added by SetDialogBoxLabel. The clicked link is marked
		/// visited, and its data is started only when it parses as an absolute http or https URI.
		/// Any other non-null link data is logged and not opened.
		/// </summary>
		protected override void LinkLabel1LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
		{
			var linkLabel = label1 as LinkLabel;
			if (linkLabel == null)
				return;
			var linkIndex = linkLabel.Links.IndexOf(e.Link);
			linkLabel.Links[linkIndex].Visited = true;
			var target = e.Link.LinkData as string;
			Uri targetUri;
			if (target != null
				&& Uri.TryCreate(target, UriKind.Absolute, out targetUri)
				&& (targetUri.Scheme == Uri.UriSchemeHttp || targetUri.Scheme == Uri.UriSchemeHttps))
				Process.Start(targetUri.AbsoluteUri);
			else if (target != null)
				Log.Error("Knowledge-base link is not a web address and was not opened: " + target);
		}
	}

	/// <summary>
	/// Static entry point for all dialogs. The private constructor means instances exist only as
	/// results built by ShowDialogWithChkBox.
	/// </summary>
	public class CustomDialog
	{
		/// <summary>
		/// Registry flag read lazily, defaulting to false. When true, ShowKnowledgeBaseDialog and
		/// ShowError return without showing anything; ShowDialog and ShowMessage do not consult it.
		/// </summary>
		static readonly LazyRegistryBool ErrorDialogsDisabled = new LazyRegistryBool(@"OfficeIntegration", "DisableErrorDialogs", false);
		
		static readonly string[] DefaultBtnLabel = { "OK" };
		const string DefaultChkBoxMsg = "Don't show this message again.";
		/// <summary>
		/// Default toast lifetime: 15000 ms, that is 15 seconds.
		/// </summary>
		const uint FifteenSecondsInMs = 15000;

		/// <summary>
		/// Native call the toast uses to make its window a child of a caller-supplied window.
		/// </summary>
		[DllImport("user32.dll", SetLastError = true)]
		private static extern IntPtr SetParent(IntPtr hWndChild, IntPtr hWndNewParent);

		CustomDialog()
		{
		}

		public uint BtnClickResult { get; private set; }
		public bool IsCheckBoxChecked { get; private set; }		

		/// <summary>
		/// Normalizes button arguments in place. A null or empty label array becomes the single
		/// "OK" button, and an index at or past the end is clamped to the last button; for example,
		/// two labels with accept index 5 give index 1. The indices are unsigned, so there is no
		/// negative case.
		/// </summary>
		static void ValidateBtnSettings(ref string[] btnLabel, ref uint acceptBtnIdxArg, ref uint cancelBtnIdxArg)
		{
			if (btnLabel == null || btnLabel.Length == 0)
			{
				btnLabel = DefaultBtnLabel;
			}
			if (acceptBtnIdxArg >= btnLabel.Length)
			{
				Log.Warn("Invalid accept button index: " + acceptBtnIdxArg + " passed in as argument for displaying a custom dialog box with " + btnLabel.Length + "buttons. Choosing the last button as the accept button instead.");
				acceptBtnIdxArg = Convert.ToUInt32(btnLabel.Length - 1);
			}
			if (cancelBtnIdxArg >= btnLabel.Length)
			{
				Log.Warn("Invalid cancel button index: " + cancelBtnIdxArg + " passed in as argument for displaying a custom dialog box with " + btnLabel.Length + "buttons. Choosing the last button as the cancel button instead.");
				cancelBtnIdxArg = Convert.ToUInt32(btnLabel.Length - 1);
			}
		}

		/// <summary>
		/// Shows a dialog modally, owned by the given window or, when the handle is zero, by the
		/// current process's main window. The NativeWindow only wraps that existing handle for the
		/// modal call, and ReleaseHandle detaches it afterwards.
		/// </summary>
		static void SetParentAndDisplayDialog(BasicDialog dialog, bool forceDialogWindowOnTop = false, IntPtr parentHandle = default(IntPtr))
		{
			Application.EnableVisualStyles();
			
			var mainWindowHandle = parentHandle == IntPtr.Zero ? Process.GetCurrentProcess().MainWindowHandle : parentHandle;
			var nativeWindow = new NativeWindow();
			nativeWindow.AssignHandle(mainWindowHandle);
			
			// Focus is saved before the modal dialog and restored after it, so the caller's
			// control gets keyboard focus back. Where user32 has no GetFocus (Mono), none is saved.
			var currentFocusWindowHandle = IntPtr.Zero;
			try { currentFocusWindowHandle = WinApi.GetFocus(); }
			catch (EntryPointNotFoundException) { }
			// The polling variant is used only when the caller asks for the dialog to stay on top.
			if (forceDialogWindowOnTop)
			{
				dialog.ShowDialogWithPolling(nativeWindow);
			}
			else
			{
				dialog.ShowDialog(nativeWindow);
			}

			nativeWindow.ReleaseHandle();

			if (currentFocusWindowHandle != IntPtr.Zero)
			{
				WinApi.SetFocus(currentFocusWindowHandle);
			}
		}
		
		/// <summary>
		/// Shows a modal dialog and returns the index of the clicked button as recorded by
		/// BasicDialog, once the dialog has closed.
		/// </summary>
		public static uint ShowDialog
			(
				string caption = "BelreVo",
				string message = "",
				string[] btnLabels = null,
				IconType iconType = IconType.None,
				uint acceptBtnIdx = 0,
				uint cancelBtnIdx = 0,
				bool useHyperlinkedText = true,
				bool forceDialogWindowOnTop = false,
				bool textWrap = false,
				IntPtr parentHandle = default(IntPtr),
				bool hideCloseButton = false
			)
		{
			ValidateBtnSettings(ref btnLabels, ref acceptBtnIdx, ref cancelBtnIdx);
			// Hyperlinked text is requested only when the calling thread is STA, whatever the
			// caller passed.
			var dialog = new BasicDialog(caption, message, btnLabels, iconType, acceptBtnIdx, cancelBtnIdx,
				useHyperlinkedText && (Thread.CurrentThread.GetApartmentState() == ApartmentState.STA), textWrap, hideCloseButton);
			
			SetParentAndDisplayDialog(dialog, forceDialogWindowOnTop, parentHandle);
			
			return dialog.BtnClickResult;
		}

		/// <summary>
		/// Same flow as ShowDialog but with a CheckBoxDialog. After the modal call ends, both the
		/// button index and the checkbox state are copied into a new CustomDialog for the caller to
		/// read.
		/// </summary>
		public static CustomDialog ShowDialogWithChkBox(string caption = "BelreVo", string message = "", string[] btnLabels = null,
								IconType iconType = IconType.None, uint acceptBtnIdx = 0, uint cancelBtnIdx = 0, string chkBoxMsg = DefaultChkBoxMsg, bool useHyperLinkedText = true, bool forceDialogWindowOnTop = false, bool textWrap = false,
								IntPtr parentHandle = default(IntPtr))
		{
			ValidateBtnSettings(ref btnLabels, ref acceptBtnIdx, ref cancelBtnIdx);
			var dialog = new CheckBoxDialog(caption, message, btnLabels, iconType, acceptBtnIdx, cancelBtnIdx, chkBoxMsg,
				useHyperLinkedText && (Thread.CurrentThread.GetApartmentState() == ApartmentState.STA), textWrap);

			SetParentAndDisplayDialog(dialog, forceDialogWindowOnTop, parentHandle);

			var cd = new CustomDialog
			{
				BtnClickResult = dialog.BtnClickResult,
				IsCheckBoxChecked = dialog.IsCheckBoxChecked
			};
			return cd;

		}

		/// <summary>
		/// Runs the Error Messag Dialog synchronously. THIS SHOULD NOT BE CALLED BY CLIENT CODE THROUGH AtlasLib!!
		/// </summary>
		/// <param name="errorEnum"> Enumeration value mapping to an error number and string. This determines the main title for the dialog box</param>
		/// <param name="message">A custom error messsage. If not provided, a built-in error messages will be used</param>
		public static void ShowKnowledgeBaseDialog(KNOWLEDGE_BASE_ERROR errorEnum, string message = "")
		{
			if (ErrorDialogsDisabled.Value)
			{
				return;
			}
			// Always a single OK button; no handle is passed, so the owner is the process main
			// window.
			var dialog = new KnowledgeBaseDialog(errorEnum, DefaultBtnLabel, message);
			SetParentAndDisplayDialog(dialog);
		}

		/// <summary>
		/// Runs the Error Messag Dialog synchronously. THIS SHOULD NOT BE CALLED BY CLIENT CODE THROUGH AtlasLib!!
		/// </summary>
		/// <param name="errorMessage">The error message to display.</param>
		/// <param name="forceErrorWindowOnTop">Forces the Error window on top of all others windows when this dialog shows</param>
		/// <param name="parentHandle">The handle for the window that will be the dialog's parent</param>
		public static void ShowError(string errorMessage, bool forceErrorWindowOnTop = false, IntPtr parentHandle = default(IntPtr))
		{
			// Any exception from building or showing the dialog is logged together with the
			// message and not rethrown.
			try
			{
				if (ErrorDialogsDisabled.Value)
				{
					return;
				}
				// Positional arguments: null labels become OK, accept and cancel index 0,
				// hyperlinks requested, no text wrap.
				ShowDialog("BelreVo", errorMessage, null, IconType.Error, 0, 0, true, forceErrorWindowOnTop, false, parentHandle);
			}
			catch (Exception e)
			{
				Log.Error("Exception trying to display a custom dialog box with the error message: " + errorMessage + ". Exception caught: " + e.Message);
			}
		}

		/// <summary>
		/// Information dialog with the default caption and a single OK button.
		/// </summary>
		public static void ShowMessage(string infoMessage)
		{
			ShowDialog(message: infoMessage, iconType: IconType.Information);
		}

		/// <summary>
		/// Result handed to a toast's callback: the clicked button index and the checkbox state
		/// when the toast closed.
		/// </summary>
		public class CheckBoxDialogResult
		{
			public uint ButtonIndex { get; set; }
			public bool IsCheckBoxChecked { get; set; }
		}

		/// <summary>
		/// Shows a toast notification with a checkbox. Invokes optional callback when notification closes.
		/// </summary>
		/// <param name="message">Message text.</param>
		/// <param name="caption">Dialog caption.</param>
		/// <param name="btnLabels">Button labels.</param>
		/// <param name="iconType">Icon type.</param>
		/// <param name="acceptBtnIdx">Index of Accept button.</param>
		/// <param name="cancelBtnIdx">Index of Cancel button.</param>
		/// <param name="textWrap">Whether to wrap text message.</param>
		/// <param name="chkBoxMsg">Checkbox text.</param>
		/// <param name="parentHandle">The handle to the parent window.</param>
		/// <param name="visibleDurationInMs">The duration in milliseconds, in which to auto-close the notificaiton.</param>
		/// <param name="resultCallback">The callback to invoke when the notification closes.</param>
		/// <exception cref="ArgumentException">Message cannot be null or empty.</exception>
		public static void ShowToastWithCheckBox
			(
				string message,
				string caption = "BelreVo",
				string[] btnLabels = null,
				IconType iconType = IconType.Question,
				uint acceptBtnIdx = 0,
				uint cancelBtnIdx = 0,
				bool textWrap = false,
				string chkBoxMsg = DefaultChkBoxMsg,
				IntPtr parentHandle = default(IntPtr),
				uint visibleDurationInMs = FifteenSecondsInMs,
				Action<CheckBoxDialogResult> resultCallback = null
			)
		{
			// Checked before any window is created.
			if (string.IsNullOrEmpty(message))
				throw new ArgumentException("Message cannot be null or empty.", nameof(message));
			
			ValidateBtnSettings(ref btnLabels, ref acceptBtnIdx, ref cancelBtnIdx);
			
			// Hyperlinked text is always off for toasts. The dialog is centered on its parent and
			// shown non-modally at the end.
			var toastDialog = new CheckBoxDialog
								(
									caption,
									message,
									btnLabels,
									iconType,
									acceptBtnIdx,
									cancelBtnIdx,
									chkBoxMsg,
									false,
									textWrap
								)
							{
								StartPosition = FormStartPosition.CenterParent
							};

			// add support for toast resizing with parent window
			if (parentHandle != IntPtr.Zero)
			{
				// SetParent runs in the Load handler, once the form's window exists, making the
				// toast a child of the given window.
				toastDialog.Load += (sender, args) => // set parent after load
				{
					SetParent(toastDialog.Handle, parentHandle);
				};
			}

			// On tick, close the toast
			var timer = new System.Windows.Forms.Timer()
			{
				Interval = (int) visibleDurationInMs
			};
			// The first tick stops and disposes the timer before closing the toast, so the timer
			// fires once. Errors are logged instead of propagating. The interval is the uint
			// duration cast to int, 15000 by default.
			timer.Tick += (sender, args) =>
			{
				try
				{
					timer.Stop();
					timer.Dispose();
					toastDialog.Close();
				}
				catch (Exception ex)
				{
					Log.Error("Toast expiration error", ex);
				}
			};
			timer.Start();

			// On closed, invoke result callback
			if (resultCallback != null)
			{
				// The result is read in FormClosed, after the dialog has recorded the button and
				// checkbox. The callback is handed to MainThread.Post rather than called directly,
				// and exceptions thrown by the callback are logged inside the posted delegate.
				toastDialog.FormClosed += (sender, args) =>
				{
					try
					{
						var result = new CheckBoxDialogResult
						{
							ButtonIndex = toastDialog.BtnClickResult,
							IsCheckBoxChecked = toastDialog.IsCheckBoxChecked
						};
						MainThread.Post(_ =>
						{
							try
							{
								resultCallback(result);
							}
							catch (Exception ex)
							{
								Log.Error("Error in result callback for toast notification", ex);
							}
						}, null);
					}
					catch (Exception ex)
					{
						Log.Error("Error closing toast notification", ex);
					}
				};
			}

			// Returns immediately; the result reaches the caller only through resultCallback.
			toastDialog.Show();
		}
	}
}
