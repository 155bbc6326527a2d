using System;
using System.Windows.Interop;
using BelreVo.Platform.Dialogs;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Lib.Controls
{
	public partial class ModalHtmlDialogWrapper : ModalDialog
	{
		private HtmlDialog _htmlDialog;

        /// <summary>
        /// Covers the host window with a wrapper window so the HTML dialog can be shown modally
        /// over it and centered on it.
        /// </summary>
        public ModalHtmlDialogWrapper(HtmlDialog htmlDialog) : base()
		{
			try
			{
				InitializeComponent();

				_htmlDialog = htmlDialog;

				IntPtr belrevoHandle = AppDependentObjectFactory.AppHandle;

				//There is no f-ing way to get a this.Owner in WPF (dispite how retarded that is)...
				WindowInteropHelper wndhelper = new WindowInteropHelper(this);
				wndhelper.Owner = belrevoHandle;

				WinApi.RECT rect = new WinApi.RECT();
				if (WinApi.GetWindowRect(belrevoHandle, ref rect))
				{
					this.Width = rect.Width;
					this.Height = rect.Height;
					this.Left = rect.Left;
					this.Top = rect.Top;
				}

				//Set the initial location
				_htmlDialog.InitialLeft = (int)(this.Left + (this.Width / 2) - 250);
				_htmlDialog.InitialTop = (int)(this.Top + (this.Height / 2) - 250);

				//We call ShowModal when the window is shown so the owner handle can be set, then we'll just close the dialog.
				Activated += CreateDialog;
			}
			catch (Exception e)
			{
				TPLogger.Error(e);
			}
		}

		/// <summary>
		/// Runs once; the handler is removed first so a later activation cannot open a second
		/// dialog. The wrapper closes in every case, including when ShowModal fails.
		/// </summary>
		private void CreateDialog(object sender, EventArgs e)
		{
            try
			{
				Activated -= CreateDialog;
				var winWrapper = new WindowInteropHelper(this);
				_htmlDialog.Owner = winWrapper.Handle;
				_htmlDialog.ShowModal();
			}
	        catch (Exception exception)
	        {
		        TPLogger.Error(exception);
	        }
	        finally
			{
				try
                {
                    Close();
                }
                catch(Exception ex)
                {
                    TPLogger.Error("Error closing modal html wrapper dialog", ex);
                }
            }
		}
	}
}
