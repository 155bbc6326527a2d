/*
 * A single image slot: a WinForms PictureBox (ImageContainer) paired with a WPF header TextBox
 * (ImageHeader), with a hover tooltip that shows an enlarged copy of the image.
 * PrepareImageControl loads an image, makes the header tabbable and refreshes the tooltip copy,
 * while Reset clears all of that again. Hovering starts a half-second DispatcherTimer; when it
 * fires, IsPopUpVisible becomes true, and leaving the image stops the timer and hides the popup.
 * Highlight and Unhighlight toggle a blue border and bold red header text, and Highlight skips
 * slots that lack either text or an image.
 */
using System;
using System.Drawing;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Media;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows.Threading;
using EvtaTra.Utilities;
using Brushes = System.Windows.Media.Brushes;
using Image = System.Drawing.Image;
using TextBox = System.Windows.Controls.TextBox;
using UserControl = System.Windows.Controls.UserControl;

namespace BrataRex.InsertFormControls
{
    /// <summary>
    /// Interaction logic for InsertImageBox.xaml
    /// </summary>
    public partial class InsertImageBox : UserControl, INotifyPropertyChanged
    {
        private string _imageText;
        /// <summary>
        /// Raised through PropertyChanged so bindings see the popup state change.
        /// </summary>
        private bool _isPopUpVisible;
        /// <summary>
        /// Set once by DisableHoverPopup; nothing here clears it, so ShowPopup and HidePopup stay
        /// inert afterwards.
        /// </summary>
        private bool _disablePopups;
        /// <summary>
        /// Created on the first hover and reused until HidePopup discards it.
        /// </summary>
        private DispatcherTimer _popupTimer;

        public InsertImageBox()
        {
            try
            {
                // A failure in XAML loading is logged rather than thrown, so named parts such as
                // ImageHeader may be missing afterwards.
                InitializeComponent();
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public bool IsPopUpVisible
        {
            get => _isPopUpVisible;
            set
            {
                _isPopUpVisible = value;
                OnPropertyChanged();
            }
        }

        public string ImageText
        {
            get => _imageText;
            set
            {
                _imageText = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Builds the hover-delay timer, or returns null on failure; ShowPopup checks for null
        /// before starting it.
        /// </summary>
        private DispatcherTimer InitializePopupTimer()
        {
            try
            {
                var popupTimer = new DispatcherTimer(DispatcherPriority.Normal)
                {
                    Interval = TimeSpan.FromMilliseconds(500)
                };

                popupTimer.Tick += (obj, e) =>
                {
                    try
                    {
                        // Stopping inside the tick makes the popup open once per hover instead of
                        // every 500 ms.
                        popupTimer.Stop();
                        IsPopUpVisible = true;
                    }
                    catch (Exception exception)
                    {
                        Logger.LogError(exception);
                    }
                };

                return popupTimer;
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
                return null;
            }
        }

        // Prevents the tooltip from ever appearing
        public void DisableHoverPopup()
        {
            // Blocks both showing and hiding, since ShowPopup and HidePopup each return early on
            // this flag.
            _disablePopups = true;
        }

        public void SetToolTipImage()
        {
            // Shares the same Image object with the tooltip's picture, so call this again after
            // ImageContainer.Image changes.
            ToolTipImage.Image = ImageContainer.Image;
        }

        public void PrepareImageControl(Image newImage, string fileLocation = null)
        {
            try
            {
                ImageContainer.Image = newImage;

                // A null or empty path leaves any earlier ImageLocation as it was; only the Image
                // itself is replaced.
                if (!string.IsNullOrEmpty(fileLocation))
                {
                    ImageContainer.ImageLocation = fileLocation;
                }

                // Slots without an image drop out of the Tab order, so Tab passes over empty
                // slots.
                ImageHeader.IsTabStop = newImage != null;
                SetToolTipImage();
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }

        public PictureBox GetPictureContainer()
        {
            return ImageContainer;
        }

        public Image GetImage()
        {
            return ImageContainer.Image;
        }

        public TextBox GetTextBox()
        {
            return ImageHeader;
        }

        public void Reset()
        {
            try
            {
                // Passing null clears the image, removes the header's tab stop and blanks the
                // tooltip copy in one call.
                PrepareImageControl(null, null);
                ImageText = "";
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }

        public void ClearText()
        {
            ImageHeader.Text = "";
        }

        public string GetText()
        {
            return ImageHeader.Text;
        }

        public void Unhighlight()
        {
            try
            {
                ApplyBorderFormatting(Brushes.Transparent, new Thickness(0));
                ApplyBoldOrRegularFormatting(false);
                ImageHeader.Foreground = Brushes.Black;
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }

        public void Highlight()
        {
            try
            {
                // Nothing is highlighted when text or image is missing; for example, an image
                // whose header is "  " counts as empty.
                if (IsEmpty())
                {
                    return;
                }

                // Unhighlight restores a transparent zero-thickness border, regular weight and
                // black text, the exact reverse of these three settings.
                ApplyBorderFormatting(Brushes.DodgerBlue, new Thickness(2));
                ApplyBoldOrRegularFormatting(true);
                ImageHeader.Foreground = Brushes.Red;
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }

        public bool IsEmpty()
        {
            // Whitespace-only header text counts as empty, the same as no image.
            return string.IsNullOrWhiteSpace(GetText()) || GetImage() == null;
        }

        private void ApplyBoldOrRegularFormatting(bool shouldFormatToBold)
        {
            try
            {
                ImageHeader.FontWeight = shouldFormatToBold 
                    ? FontWeights.Bold : FontWeights.Regular;
                
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }

        private void ScaleToolTip()
        {
            try
            {
                // Doubles the control's rendered size for the tooltip, and the image gets 40 units
                // less in each direction; a 150x100 control gives a 300x200 panel holding a
                // 260x160 image.
                ToolTipStackPanel.Width = ActualWidth * 2;
                ToolTipStackPanel.Height = ActualHeight * 2;
                ImageCarrier.Width = ToolTipStackPanel.Width - 40;
                ImageCarrier.Height = ToolTipStackPanel.Height - 40;
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }

        public void DoEnabling()
        {
            try
            {
                // Read-only only; the header stays focusable, and its tab stop still depends on
                // whether an image is loaded.
                ImageHeader.IsReadOnly = false;
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }

        public void PreventEnabling()
        {
            try
            {
                ImageHeader.IsReadOnly = true;
                
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }

        public void FocusTextHeader()
        {
            ImageHeader.Focus();
        }

        public void SelectAllText()
        {
            try
            {
                // Focus comes first so the selection is visible in the focused box.
                ImageHeader.Focus();
                ImageHeader.SelectAll();
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }

        public void FocusImage()
        {
            ImageContainer.Focus();
        }

        private void HidePopup()
        {
            try
            {
                if (_disablePopups)
                {
                    return;
                }

                // Stopping the pending timer keeps a tick that is already scheduled from opening
                // the popup after the pointer has left.
                if (_popupTimer != null)
                {
                    _popupTimer.Stop();
                    // Dropping the timer means the next hover builds a new one through
                    // InitializePopupTimer.
                    _popupTimer = null;
                }

                IsPopUpVisible = false;
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }

        private void ShowPopup()
        {
            try
            {
                // A slot without an image never shows the enlarged tooltip.
                if (_disablePopups || ImageContainer.Image == null)
                {
                    return;
                }

                if (_popupTimer == null)
                {
                    _popupTimer = InitializePopupTimer();
                }

                if (_popupTimer != null)
                {
                    // Start on a timer that is already running resets its 500 ms countdown.
                    _popupTimer.Start();
                }
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }

        private void ApplyBorderFormatting(SolidColorBrush brush, Thickness borderThickness)
        {
            try
            {
                BgBorder.BorderBrush = brush;
                BgBorder.BorderThickness = borderThickness;
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }

        private void InsertImageBox_OnLoaded(object sender, System.Windows.RoutedEventArgs e)
        {
            try
            {
                // ActualWidth and ActualHeight are only meaningful after layout, so scaling waits
                // for Loaded and is not redone on later resizes.
                ScaleToolTip();
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }

        /// <summary>
        /// The (object, EventArgs) signature matches the PictureBox's WinForms mouse events rather
        /// than WPF routed events.
        /// </summary>
        private void ImageContainer_OnMouseEnter(object sender, EventArgs e)
        {
            try
            {
                ShowPopup();
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }

        private void ImageContainer_OnMouseLeave(object sender, EventArgs e)
        {
            try
            {
                HidePopup();
            }
            catch (Exception exception)
            {
                Logger.LogError(exception);
            }
        }

        /// <summary>
        /// CallerMemberName fills in the calling property's name, so the setters can call this
        /// without arguments.
        /// </summary>
        protected virtual void OnPropertyChanged([CallerMemberName]string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
