/*
 * Asks for the application settings dialog for an engine, optionally naming the tab type to select
 * first.
 */
using System;
using GalaSoft.MvvmLight.Messaging;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Messages
{
    public class ApplicationSettingsDialogMessage : MessageBase
    {
        public EngineProxy EngineProxy { get; private set; }
        public Type SelectedTab { get; private set; }

        public ApplicationSettingsDialogMessage(EngineProxy engineProxy, Type selectedTab)
        {
            EngineProxy = engineProxy;
            SelectedTab = selectedTab;
        }

        /// <summary>
        /// A null SelectedTab means no tab is requested.
        /// </summary>
        public ApplicationSettingsDialogMessage(EngineProxy engineProxy) : this(engineProxy, null)
        {
        }

    }
}
