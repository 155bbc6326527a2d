/*
 * Packages favorite-state changes for formulas and sends them to the service in one
 * change_favorite request. Each ChangeFavoriteRequestArgs records a formula's personal and client
 * favorite flags before and after the change, and ChangeFavoriteListArgs wraps the list for
 * ServiceManager. The reply is discarded and any exception is logged and swallowed, so callers get
 * no success or failure signal.
 */
using BelreVo.TaskPane.FuelService.Models;
using System;
using System.Collections.Generic;

namespace BelreVo.TaskPane.FuelService.Services
{
    public class ChangeFavoriteRequestArgs
    {
        public string FormulaName { get; set; }
        public bool IsScreening { get; set; }
        public string Source { get; set; }

        /// <summary>
        /// Original and changed flags sit side by side, so each request carries both the old and
        /// the new state of each favorite.
        /// </summary>
        public bool OriginalPersonalFavorite { get; set; }
        public bool OriginalClientFavorite { get; set; }

        public bool ChangedPersonalFavorite { get; set; }
        public bool ChangedClientFavorite { get; set; }

        public ChangeFavoriteRequestArgs(string name, bool screening, string source, bool originalPersonalFav, bool originalClientFav, bool changedPersonalFav, bool changedClientFav)
        {
            FormulaName = name;
            IsScreening = screening;
            Source = source;
            OriginalPersonalFavorite = originalPersonalFav;
            OriginalClientFavorite = originalClientFav;
            ChangedPersonalFavorite = changedPersonalFav;
            ChangedClientFavorite = changedClientFav;
        }
    }

    public class ChangeFavoriteListArgs : ServiceArgsBase
    {
        public List<ChangeFavoriteRequestArgs> ChangeList { get; set; }

        public ChangeFavoriteListArgs(List<ChangeFavoriteRequestArgs> requestList)
        {
            ChangeList = requestList;
        }
    }

    static class ChangeFavoriteService
    {
        internal static void ChangeFavorite(ChangeFavoriteListArgs args)
        {
            try
            {
                var response = ServiceManager.ServiceRequest("change_favorite", args);
            }
            catch (Exception e)
            {
                ServiceManager.LogException(e);
            }
        }
    }
}
