/*
 * Window view model for a feature dialog: it sizes the window from the feature's dialog options
 * and supplies the dialog's primitive handlers to the base view model. Screen size comes from
 * injected functions that default to the primary screen, so sizing can be computed without a real
 * display. The window is reached only through IOiRemoteWindow.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using BelreVo.OiRemote.Common.ViewModels;
using BelreVo.OiRemote.Features.Enums;
using BelreVo.OiRemote.Features.Models;
using BelreVo.OiRemote.Features.Options;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.Windows.Interfaces;
using BelreVo.Utilities.Atlas;
using System.Windows.Input;

namespace BelreVo.OiRemote.Windows.ViewModels
{
    public class OiRemoteWindowViewModel : OiRemoteViewModel
    {
        private readonly IOiRemoteWindow _window;

        private readonly IPrimitiveHandlersFactory _primitiveHandlersFactory;
        /// <summary>
        /// Called at each SetWindowSize rather than cached, so the current screen size is used
        /// every time.
        /// </summary>
        private readonly Func<double> _getScreenHeight;
        private readonly Func<double> _getScreenWidth;

        internal OiRemoteWindowViewModel(IOiRemoteWindow window, 
            IPrimitiveHandlersFactory primitiveHandlersFactory, FeatureDefinition featureDefinition)
            : this(window, primitiveHandlersFactory, featureDefinition, () => SystemParameters.PrimaryScreenHeight, () => SystemParameters.PrimaryScreenWidth)
        {
        }

        /// <summary>
        /// The optional command goes straight to the base constructor; every other argument must be
        /// non-null.
        /// </summary>
        internal OiRemoteWindowViewModel(IOiRemoteWindow window, IPrimitiveHandlersFactory primitiveHandlersFactory, FeatureDefinition featureDefinition, Func<double> getScreenHeight, Func<double> getScreenWidth, ICommand configureBrowserCommand = null)
            : base(featureDefinition, configureBrowserCommand)
        {
            _window = window ?? throw new ArgumentNullException(nameof(window));
            _primitiveHandlersFactory = primitiveHandlersFactory ?? throw new ArgumentNullException(nameof(primitiveHandlersFactory));
            _getScreenHeight = getScreenHeight ?? throw new ArgumentNullException(nameof(getScreenHeight));
            _getScreenWidth = getScreenWidth ?? throw new ArgumentNullException(nameof(getScreenWidth));
        }

        /// <summary>
        /// Never throws: a UI that is not DialogOptions, or any other error, is logged, and the
        /// window keeps its current size.
        /// </summary>
        public void SetWindowSize(UIOptions ui)
        {
            try
            {
                if (ui is DialogOptions options)
                {
                    switch (options.PreferredSizeUnit)
                    {
                        case FeaturePreferredSizeUnit.Percent:
                            // Percent mode: a percentage outside (0, 100] falls back to 57 by 55.
                            // Example: WidthPercent 80 on a 1920-wide screen gives 1536; null or
                            // 120 gives 1920 * 57 / 100 = 1094.4.
                            var width = IsSizeValid(options.WidthPercent, 100)
                                ? options.WidthPercent.Value
                                : 57;
                            var height = IsSizeValid(options.HeightPercent, 100)
                                ? options.HeightPercent.Value
                                : 55;

                            _window.Width = _getScreenWidth() * width / 100;
                            _window.Height = _getScreenHeight() * height / 100;
                            break;
                        // Pixel mode, also used for any other unit: each size must lie in (0,
                        // screen size], or it falls back to 1100 by 600. Example: on a 1920 by
                        // 1080 screen, WidthPx 2500 gives 1100 and HeightPx 700 stays 700.
                        case FeaturePreferredSizeUnit.Pixels:
                        default:
                            _window.Width = IsSizeValid(options.WidthPx, _getScreenWidth())
                                ? options.WidthPx.Value
                                : 1100;
                            _window.Height = IsSizeValid(options.HeightPx, _getScreenHeight())
                                ? options.HeightPx.Value
                                : 600;
                            break;
                    }
                }
                else
                {
                    throw new ArgumentException("Object of type DialogOptions is expected.");
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        /// <summary>
        /// Passing this window lets the factory build handlers that act on the dialog itself.
        /// </summary>
        protected override IEnumerable<IPrimitiveHandler> CreatePrimitiveHandlers()
        {
            return _primitiveHandlersFactory.CreateDialogPrimitiveHandlers(_window);
        }

        /// <summary>
        /// Null, zero and negative sizes are invalid; the upper bound is inclusive, so a size equal
        /// to max is accepted.
        /// </summary>
        private static bool IsSizeValid(double? size, double max)
        {
            return size != null && size>0 && size <= max;
        }
    }
}
