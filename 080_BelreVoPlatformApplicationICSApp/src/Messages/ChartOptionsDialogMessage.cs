using System;
using GalaSoft.MvvmLight.Messaging;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Messages
{
    /// <summary>
    /// Warrants the ChartOptionsDialog to open and display the specified
    /// tabs.
    /// </summary>
    public class ChartOptionsDialogMessage : MessageBase
    {
        /// <summary>
        /// The predicate decides which tab types the dialog includes.
        /// </summary>
        public ChartOptionsDialogMessage(ChartProxy chartProxy, Func<Type, bool> tabPredicate)
        {
            ChartProxy = chartProxy;
            TabPredicate = tabPredicate;
        }

        public ChartOptionsDialogMessage(ChartProxy chartProxy, Type chosenTab)
        {
            ChartProxy = chartProxy;
            // Shows exactly one tab; a null chosenTab matches only a null type, so no tab is
            // shown.
            TabPredicate = t => t == chosenTab;
        }

        public ChartProxy ChartProxy { get; private set; }

        /// <summary>
        /// func that passes a tabType and tests it to see if it should be included in the 
        /// list of filtered tabs.
        /// </summary>
        public Func<Type, bool> TabPredicate { get; private set; }
    }
}
