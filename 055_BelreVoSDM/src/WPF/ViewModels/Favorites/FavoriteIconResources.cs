/*
 * Loads the favorites tree icon dictionary once and hands out images from it by key.
 */
using System;
using System.Windows;
using System.Windows.Media.Imaging;

namespace BelreVo.SDM.WPF.ViewModels.Favorites
{
    public class FavoriteIconResources
    {
        public const string ResourceDictionaryLocation = @"/Resources/Icon/FavoriteTreeIconResources.xaml";
        private static FavoriteIconResources _instance;
        private readonly ResourceDictionary _resources;

        private FavoriteIconResources()
        {
            // Setting Source loads the XAML dictionary at construction.
            _resources = new ResourceDictionary()
            {
                Source = new Uri(ResourceDictionaryLocation, UriKind.Relative)
            };
        }

        /// <summary>
        /// Creates the instance on first use, so callers need not call Initialize first.
        /// </summary>
        public static FavoriteIconResources Instance
        {
            get
            {
                if (_instance == null)
                    Initialize();

                return _instance;
            }
        }

        public static bool IsInitialized
        {
            get { return _instance != null; }
        }

        public static void Initialize()
        {
            // Repeated calls keep the existing instance.
            _instance = _instance ?? new FavoriteIconResources();
        }

        public BitmapImage GetIcon(string key)
        {
            // Returns null when the key is missing or its value isn't a BitmapImage.
            return _resources[key] as BitmapImage;
        }
    }
}
