/*
 * Defines the internal callback surface that component-side code uses to reach its host; the
 * scripting dispatcher sends every outcome it reports through ScriptActionComplete.
 */
using System;
using System.Windows;
using BelreVo.Interop.MelsaTor;
using BelreVo.Platform.ApplicationInterface.Scripting;

namespace BelreVo.Platform.ApplicationInterface
{
    internal interface IHostHook : IDisposable
    {
        void CloseApplication();

        void AugmentMenu( IMenu menu );

        void PropertyChanged( string property );

        /// <summary>
        /// Receives script outcomes from the dispatcher, either directly or after being marshalled
        /// back to the thread that dispatched the action.
        /// </summary>
        void ScriptActionComplete( ScriptResult result );

        bool GetControllerId( out string id );

        bool ShareComponentAsEmail();

        bool ManageShortcuts();

        bool AddChannelWithName( string name );

        bool RemoveChannelWithName( string name );

        BroadcastMenu BroadcastMenu { get; }
    }
}
