using System;
using System.Windows.Markup;
using BelreVo.Platform.Application.ICS.Core;
using log4net;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using SharpVectors.Converters;

namespace BelreVo.Platform.Application.ICS.Application.Svg
{
    /// <summary>
    /// Converts svg files into WPF drawing images; every failure is logged and yields null instead
    /// of throwing.
    /// </summary>
    public static class SvgHelperFunctions
    {
        /// <summary>
        /// Get the image source wpf markup object from the svg file pointed to by the uri.
        /// </summary>
        /// <param name="uri">Uri pointing to the svg file.</param>
        /// <param name="logger">Optional logger for reporting information or null for default.</param>
        /// <returns>The wpf object that represents the image source or null on any error.</returns>
        public static System.Windows.Media.ImageSource GetImageSource(Uri uri, ILog logger = null)
        {
            System.Diagnostics.Contracts.Contract.Requires(uri != null);

            if(logger == null)
            {
                logger = Log;
            }

            // Relative uris are rejected because only the absolute form is passed on as a path
            // string.
            if(uri.IsAbsoluteUri)
            {
                return GetImageSource(uri.ToString(), logger);
            }

            logger.ErrorFormat("Can't create image source from relative uri:{0}", uri.ToString());
            return null;
        }

        /// <summary>
        /// Get the image source wpf markup object from the svg file path.
        /// </summary>
        /// <param name="path">Path to the svg file.</param>
        /// <param name="logger">Optional logger for reporting information or null for default.</param>
        /// <returns>The wpf object that represents the image source or null on any error.</returns>
        public static System.Windows.Media.ImageSource GetImageSource(string path, ILog logger = null)
        {
            if(logger == null)
            {
                logger = Log;
            }

            System.Windows.Media.ImageSource drawingImage = null;

            // Null, empty or whitespace paths are logged and return null without trying to load.
            if(!string.IsNullOrWhiteSpace(path))
            {
                try
                {
                    // The markup extension is run directly from code with a fresh service
                    // provider; a result that is not a DrawingImage counts as failure.
                    System.Windows.Media.DrawingImage tempImage = new SvgImageExtension(path).ProvideValue(new Core.ServiceProvider()) as System.Windows.Media.DrawingImage;

                    if(tempImage != null)
                    {
                        drawingImage = tempImage;
                    }
                    else
                    {
                        logger.ErrorFormat("Error trying to create drawing image from svg, path:{0}", path);
                    }
                }
                catch(Exception)
                {
                    logger.ErrorFormat("Exception caught while trying to create image from svg, path:{0}", path);
                }
            }
            else
            {
                logger.ErrorFormat("Can't create timage source from empty/null path/uri:{0}", path);
            }

            return drawingImage;
        }

        /// <summary>
        /// Default logger used when the caller passes none.
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger(typeof(SvgHelperFunctions));
    }
}
