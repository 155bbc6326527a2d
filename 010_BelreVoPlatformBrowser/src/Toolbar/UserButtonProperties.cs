/*
 * Applies a definition to a user button. Name and alignment go to the control, and each image
 * state source is loaded asynchronously into the inner image button. The tooltip is set directly.
 * SourceFormat is accepted and ignored. Width is not overridden, so a definition with Width makes
 * the base class throw and the factory drops the button.
 */
using System;
using System.Windows.Media.Imaging;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Platform.Browser.Toolbar
{
   class UserButtonProperties : ComponentProperties
   {
      readonly protected UserButton userButton;

      public UserButtonProperties(UserButton userButton)
      {
         this.userButton = userButton;
      }

      public override void SetName(string name)
      {
         userButton.Name = name;
      }

      public override void SetHorizontalAlignment(string horizontalAlignment)
      {
         ToolbarComponentUtils.SetButtonHorizontalAlignment(userButton, horizontalAlignment);
      }

      /// <summary>
      /// Empty so that a SourceFormat parameter does not throw NotSupportedException.
      /// </summary>
      public override void SetSourceFormat(string sourceFormat)
      {
      }

      public override void SetSource(string source)
      {
         SetImageSource(source, (BitmapSource imageSource) => userButton.customImageButton.Source = imageSource);
      }

      public override void SetHoverSource(string hoverSource)
      {
         SetImageSource(hoverSource, (BitmapSource imageSource) => userButton.customImageButton.MouseOverSource = imageSource);
      }

      public override void SetPressedSource(string pressedSource)
      {
         SetImageSource(pressedSource, (BitmapSource imageSource) => userButton.customImageButton.PressedSource = imageSource);
      }

      public override void SetDisabledSource(string disabledSource)
      {
         SetImageSource(disabledSource, (BitmapSource imageSource) => userButton.customImageButton.DisabledSource = imageSource);
      }

      /// <summary>
      /// The source string selects a fetcher through ImageFetcherFactory. A timer labelled with the
      /// fetcher is stopped when the fetch completes, whether it succeeds or fails. The
      /// continuation runs on the caller's synchronization context, so the assignment reaches the
      /// WPF control on its own thread. That scheduler requires a current context, for example the
      /// UI thread. On failure each inner exception is logged, and the image property keeps its
      /// previous value.
      /// </summary>
      private void SetImageSource(string source, Action<BitmapSource> setImageSourceAction)
      {
         ImageFetcher imageFetcher = ImageFetcherFactory.Create(source);
         var sourceTimer = new BrowserTimer(imageFetcher.ToString());
         imageFetcher.GetImageAsync().ContinueWith((imageTask) =>
         {
            sourceTimer.Stop();
            if (imageTask.Exception == null)
            {
               setImageSourceAction(imageTask.Result);
            }
            else
            {
               foreach (Exception e in imageTask.Exception.InnerExceptions)
               {
                  Log.Error($"In UserButton.SetImageSource(), {nameof(ImageFetcher)}().GetImageAsync() has encountered exception", e);
               }
            }
         }, System.Threading.Tasks.TaskScheduler.FromCurrentSynchronizationContext());
      }

      public override void SetToolTipInfo(string toolTipInfo)
      {
         userButton.customImageButton.ToolTip = toolTipInfo;
      }
   }
}
