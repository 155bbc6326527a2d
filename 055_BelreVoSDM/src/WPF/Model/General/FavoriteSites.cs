/*
 * Keeps the homepage's favorite websites as a lazily loaded singleton, read from an XML string in
 * the settings view model and written back when ReloadFrom replaces the contents. Views bind to
 * the list, to its CanAddSite and AnyEntries flags and to a delete command. Every collection
 * change re-raises both flags. GetCopy and ReloadFrom let an editor work on a detached copy and
 * then commit it.
 */
using EvtaTra.Extensions;
using EvtaTra.Utilities;
using DMUtilities;
using System;
using System.Collections.ObjectModel;
using System.Collections.Specialized;   
using System.ComponentModel;
using System.Windows.Input;

namespace BelreVo.SDM.WPF.Model.General
{
    public class FavoriteSites : ObservableCollection<WebsiteSignature>
    {
        private static FavoriteSites _instance;

        public static FavoriteSites Instance
        {
            get
            {
                // The list is loaded from settings on the first read; later reads reuse the cached
                // instance.
                _instance = _instance ?? LoadInstance();
                return _instance;
            }
        }

        private static FavoriteSites LoadInstance()
        {
            var serialized = AppEnvironment.Instance.SettingsViewModel.FavoriteSitesString;

            FavoriteSites instance = null;

            if(!string.IsNullOrEmpty(serialized))
            {
                instance = serialized.LoadFromXml<FavoriteSites>();
            }

            // An empty setting, or a deserialization that yields null, falls back to an empty
            // list.
            return instance ?? new FavoriteSites();
        }

        /// <summary>
        /// This limit is read only by CanAddSite: with two entries that flag is true, with three it
        /// is false.
        /// </summary>
        private const int MaxNumberOfEntries = 3;

        public ICommand DeleteFavoriteWebsiteCommand
        {
            get { return new RelayCommand(DeleteFavoriteWebsite); }
        }

        public bool CanAddSite
        {
            get { return Count < MaxNumberOfEntries; }
        }

        /// <summary>
        /// Removes entries whose URL is not well formed
        /// </summary>
        /// <param name="favoriteSites">FavoriteSites object with links</param>
        public static void RemoveAnyInvalidUrls(FavoriteSites favoriteSites) 
        {
            try
            {
                // The loop walks backwards so RemoveAt does not shift indexes that are still to be
                // visited. An exception midway is logged, and removals already made stay in place.
                for (int i = favoriteSites.Count - 1; i >= 0; i--) // remove invalid entries
                {
                    var site = favoriteSites[i];
                    if (IsValidUrl(site.Url) == false)
                    {
                        Logger.LogError("Favorite sites contains invalid URL which will be excluded from favorites list on home page: " + site.Url);
                        favoriteSites.RemoveAt(i);
                    }
                }
            }
            catch(Exception ex)
            {
                Logger.LogError(ex);
            }
        }
        private static bool IsValidUrl(string url) => Uri.IsWellFormedUriString(url, System.UriKind.Absolute) || //ensure website is valid, with URI scheme.
                                            Uri.IsWellFormedUriString("http://" + url, System.UriKind.Absolute);// or missing URI scheme.


        /// <summary>
        /// The command parameter must be a WebsiteSignature that is already in this list; anything
        /// else is logged and ignored.
        /// </summary>
        private void DeleteFavoriteWebsite(object o)
        {
            var documentSignature = o as WebsiteSignature;

            if (documentSignature == null)
            {
                Logger.LogError("The parameter passed in is not document signature. Logic error.");
                return;
            }

            if (!Contains(documentSignature))
            {
                Logger.LogError("The parameter passed in is not in the collection. Logic error");
                return;
            }

            Remove(documentSignature);
        }

        private void SaveToSettingStorage()
        {
            AppEnvironment.Instance.SettingsViewModel.FavoriteSitesString = this.ToXmlString();
        }

        /// <summary>
        /// CanAddSite and AnyEntries depend on Count, so any add, remove, replace or reset
        /// re-raises both flags after the base notification.
        /// </summary>
        protected override void OnCollectionChanged(NotifyCollectionChangedEventArgs e)
        {
            base.OnCollectionChanged(e);
            OnPropertyChanged(new PropertyChangedEventArgs("CanAddSite"));
            OnPropertyChanged(new PropertyChangedEventArgs("AnyEntries"));
        }

        /// <summary>
        /// This is a deep copy: each entry goes through its own GetCopy, so editing the copy leaves
        /// this instance untouched.
        /// </summary>
        public FavoriteSites GetCopy()
        {
            var copy = new FavoriteSites();

            foreach (var item in this)
            {
                copy.Add(item.GetCopy() as WebsiteSignature);
            }

            return copy;
        }

        /// <summary>
        /// Clears the list, then re-adds a copy of each site, so every add raises its own
        /// notification and the CanAddSite and AnyEntries flags along with it.
        /// </summary>
        public void ReloadFrom(FavoriteSites sites)
        {
            this.Clear();
            foreach (var item in sites)
            {
                Add(item.GetCopy() as WebsiteSignature);
            }

            // Persists the new contents as XML into the settings string that LoadInstance reads.
            SaveToSettingStorage();
        }

        public bool AnyEntries
        {
            get { return Count > 0; }
        }
    }
}
