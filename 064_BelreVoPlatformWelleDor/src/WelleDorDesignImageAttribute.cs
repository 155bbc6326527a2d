using System;

namespace BelreVo.Platform.WelleDor
{
    /// <summary>
    ///  Indicates whether design-time WelleDor control has a modified representation from standard placeholder.
    /// </summary>
    class WelleDorDesignImageAttribute : Attribute
    {
        public WelleDorDesignImageAttribute(string imageRelativePath)
        {
            // Relative URI, resolved by BitmapImage against the application's resources when the
            // designer placeholder is built.
            ImagePath = new Uri(imageRelativePath, UriKind.Relative);
        }

        public Uri ImagePath
        {
            get;
            private set;
        }
    }
}
