using System;
using System.Windows.Input;
using BelreVo.SDM.WPF.ViewModels.ContextMenu;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using DMUtilities;
using PdfiumViewer;

namespace BelreVo.SDM.WPF.ViewModels.Document
{
	/// <summary>
	/// Maps the navigation bar's commands and labels onto the Pdfium document view model.
	/// </summary>
	public class PdfiumNavigationViewModel : DocumentNavigationViewModel
	{
		private PdfiumDocumentViewModel _document;
		private ContextMenuViewModel _zoomMenu;

		public PdfiumNavigationViewModel(PdfiumDocumentViewModel parent)
		{
			// Set the document
			_document = parent;

			// Subscribe to the document's properties to update the navigaion controls when the document is updated
			_document.PropertyChanged += OnDocumentPropertyChanged;
		}

		protected override void OnDispose()
		{
			// Unhooks the handler so the document no longer calls back into this disposed view
			// model.
			_document.PropertyChanged -= OnDocumentPropertyChanged;
			base.OnDispose();
		}

		/// <summary>
		/// Fires whenever a property from the document is changed.
		/// </summary>
		private void OnDocumentPropertyChanged(Object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			// Only these three document properties are forwarded. Other document changes do not
			// refresh the navigation controls.
			if (e.PropertyName == "CurrentPage")
			{
				OnPropertyChanged("CurrentPage");
			}

			if (e.PropertyName == "NumberOfPages")
			{
				// A change to the page count is raised as OfPages, because the view binds to the
				// formatted label and not to the count.
				OnPropertyChanged("OfPages");
			}

			if (e.PropertyName == "ZoomPercent")
			{
				OnPropertyChanged("ZoomPercent");
			}
		}

		#region Public Commands

		/// <summary>
		/// Updates the current page to the previous page
		/// </summary>
		public ICommand PrevPageCommand
		{
			// Each read returns a new RelayCommand instance.
			get { return new RelayCommand(PrevPage); }
		}

		/// <summary>
		/// Sets the current page to the next page
		/// </summary>
		public ICommand NextPageCommand
		{
			get { return new RelayCommand(NextPage); }
		}

		/// <summary>
		/// Sets the current page to the page entered by the view
		/// </summary>
		public ICommand GoToPageCommand
		{
			get { return new RelayCommand(GoToPage); }
		}

		/// <summary>
		/// Zooms into the pdf viewer
		/// </summary>
		public ICommand ZoomInCommand
		{
			get { return new RelayCommand(ZoomIn); }
		}

		/// <summary>
		/// Zooms out of the pdf viewer
		/// </summary>
		public ICommand ZoomOutCommand
		{
			get { return new RelayCommand(ZoomOut); }
		}

		/// <summary>
		/// Sets the zoom percent to the new zoom percent that the user entered into the zoom textbox. 
		/// </summary>
		public ICommand SetZoomCommand
		{
			get { return new RelayCommand(SetZoomFromTextBox); }
		}

		/// <summary>
		/// Rotates the pdf counter-clockwise
		/// </summary>
		public ICommand RotateLeftCommand
		{
			get { return new RelayCommand(RotateLeft); }
		}

		/// <summary>
		/// Rotates the pdf clockwise
		/// </summary>
		public ICommand RotateRightCommand
		{
			get { return new RelayCommand(RotateRight); }
		}

		#endregion

		#region Commands Implementation

		/// <summary>
		/// Navigates to the previous page
		/// </summary>
		private void PrevPage()
		{
			// No bounds check is made here, so the decremented value goes straight to the
			// document.
			CurrentPage--;
		}

		/// <summary>
		/// Navigates to the next page
		/// </summary>
		private void NextPage()
		{
			CurrentPage++;
		}

		/// <summary>
		/// Navigates to the page entered in by the user
		/// </summary>
		private void GoToPage(Object parameter)
		{
			Int32 targetPage;
			// A null parameter fails the parse and takes the else branch.
			Boolean page = Int32.TryParse(parameter != null ? parameter.ToString() : null, out targetPage);

			// Page is a valid number
			if (page && targetPage > 0)
			{
				CurrentPage = targetPage;
			}
			else
			{
				// When the typed text is not a positive whole number, the page is left unchanged
				// and this notification makes the bound text box show the real current page again.
				OnPropertyChanged("CurrentPage");
			}
		}

		/// <summary>
		/// Zooms into the pdf viewer
		/// </summary>
		private void ZoomIn()
		{
			_document.ZoomIn();
		}

		/// <summary>
		/// Zooms out of the pdf viewer
		/// </summary>
		private void ZoomOut()
		{
			_document.ZoomOut();
		}

		/// <summary>
		/// Sets the zoom percent to the new zoom percent that the user entered into the zoom textbox. 
		/// </summary>
		private void SetZoomFromTextBox(Object obj)
		{
			Double numberResult;

			if (Double.TryParse(obj != null ? obj.ToString() : null, out numberResult))
			{
				// The cast truncates toward zero, so "125.7" sets 125 percent. No range check is
				// made here, so zero or negative values are passed on as they are.
				SetZoomValue((Int32)numberResult);
			}
			else
			{
				// When the typed text does not parse, the zoom is left unchanged and this
				// notification makes the zoom text box show the real percentage again.
				OnPropertyChanged("ZoomPercent");
			}
		}

		/// <summary>
		/// Rotates the pdf counter-clockwise
		/// </summary>
		private void RotateLeft()
		{
			_document.RotateCounterClockwise();
		}

		/// <summary>
		/// Rotates the pdf clockwise
		/// </summary>
		private void RotateRight()
		{
			_document.RotateClockwise();
		}

		#endregion

		#region Properties

		/// <summary>
		/// Gets or sets the PdfiumViewer zoom context menu
		/// </summary>
		public ContextMenuViewModel ZoomMenu
		{
			get
			{
				// The menu is created on first read and gets this instance so it can call
				// SetZoomValue and SetZoomMode.
				return _zoomMenu ?? (_zoomMenu = new ZoomMenuViewModel(this));
			}

			set
			{
				_zoomMenu = value;
				OnPropertyChanged(nameof(ZoomMenu));
			}
		}

		/// <summary>
		/// Sets the current zoom of the pdf viewer in percentage
		/// </summary>
		public void SetZoomValue(Int32 zoomPercent)
		{
			_document.ZoomPercent = zoomPercent;
		}

		/// <summary>
		/// Sets the zoom mode of the pdf viewer
		/// </summary>
		/// <param name="mode">The zoom mode chosen by the user</param>
		public void SetZoomMode(PdfViewerZoomMode mode)
		{
			_document.SetZoomMode(mode);
		}


		/// <summary>
		/// Gets the zoom in percentage
		/// </summary>
		public String ZoomPercent
		{
			get
			{
				// For example, a zoom of 150 shows as "150%".
				return String.Format("{0}%", _document.ZoomPercent);
			}
		}

		/// <summary>
		/// Gets the document
		/// </summary>
		public PdfiumDocumentViewModel Document
		{
			get
			{
				return _document;
			}

			set
			{
				_document = value;
				OnPropertyChanged("Document");
			}
		}

		/// <summary>
		/// Gets or sets the current page of the document
		/// </summary>
		public Int32 CurrentPage
		{
			get
			{
				return _document.CurrentPage;
			}

			set
			{
				_document.CurrentPage = value;
				OnPropertyChanged("CurrentPage");
			}
		}

		/// <summary>
		/// Gets the declarative displayed in this format ("of # of pages")
		/// </summary>
		public String OfPages
		{
			get
			{
				// For example, a 12-page document shows as "of 12".
				return String.Format("of {0}", _document.NumberOfPages);
			}
		}

		/// <summary>
		/// Gets the name of the control
		/// </summary>
		public override String Name
		{
			get
			{
				return "PdfiumNavigationViewModel";
			}
		}

		#endregion
	}
}
