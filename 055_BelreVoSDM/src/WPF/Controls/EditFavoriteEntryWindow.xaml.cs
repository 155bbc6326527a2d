/*
 * Dialog for editing a favorite's title and URL, writing changes into the given FavoriteEntry
 * object only when Save is clicked. The constructor fills both boxes, decides whether the URL is
 * read-only and sets the Save state. It hooks events only after that, so the initial text
 * assignments trigger no handlers. Each later text change re-evaluates whether Save is enabled.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using EvtaTra.Utilities;
using BelreVo.SDM.WPF.ViewModels.Favorites;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.WPF.Controls
{
    public partial class EditFavoriteEntryWindow : Window
    {
        private readonly FavoriteEntry _entry;
        private readonly bool _isUrlEditingDisabled;

        public EditFavoriteEntryWindow(FavoriteEntry entry, Window parentWindow)
        {
            Owner = parentWindow;
            InitializeComponent();
            _entry = entry;
            TxtTitle.Text = _entry.Title;
            TxtUrl.Text = DocumentHelper.MaskFdsDocumentUrlIfNecessary(_entry.Url);
            // URL editing is off for online documents unless the debug setting to show their URLs
            // is on.
            _isUrlEditingDisabled = !DebugSettings.ShouldDisplayBelreVoDocumentUrl && entry.IsOnlineDocument;
            TxtUrl.IsReadOnly = _isUrlEditingDisabled;
            RefreshSaveButtonState();
            HookUpEvents();
        }
		private void HookUpEvents()
		{
			TxtTitle.TextChanged += TxtTitleOnTextChanged;
			TxtUrl.TextChanged += TxtUrlOnTextChanged;
			BtnSave.Click += BtnSaveOnClick;
			BtnCancel.Click += BtnCancelOnClick;
		}

		private void BtnCancelOnClick(object sender, RoutedEventArgs routedEventArgs)
		{
			try
			{
				Close();
			}
			catch (Exception ex)
			{
                Logger.LogError(ex);
			}
		}

		private void BtnSaveOnClick(object sender, RoutedEventArgs routedEventArgs)
		{
			try
			{
                _entry.Title = TxtTitle.Text;
                // When editing is disabled the box holds the possibly masked URL, so it is not
                // copied back into the entry.
                if (!_isUrlEditingDisabled)
                {
				    _entry.Url = TxtUrl.Text;
                }
				Close();
			}
			catch (Exception ex)
			{
                Logger.LogError(ex);
			}
		}

		private void TxtUrlOnTextChanged(object sender, TextChangedEventArgs textChangedEventArgs)
		{
			try
			{
				RefreshSaveButtonState();
			}
			catch (Exception ex)
			{
                Logger.LogError(ex);
			}
		}
		private void TxtTitleOnTextChanged(object sender, TextChangedEventArgs textChangedEventArgs)
		{
			try
			{
				RefreshSaveButtonState();
			}
			catch (Exception ex)
			{
                Logger.LogError(ex);
			}
		}

		// Sets the Save button to disable if there's no valid input, for better ux
		private void RefreshSaveButtonState()
		{
            // Only null or empty counts as missing, e.g. a title of three spaces still enables
            // Save.
            if (String.IsNullOrEmpty(TxtTitle.Text) || String.IsNullOrEmpty(TxtUrl.Text))
            {
                BtnSave.IsEnabled = false;
                return;
            }
            BtnSave.IsEnabled = true;
		}
	}
}
