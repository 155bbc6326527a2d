/*
 * Routes named script actions to methods of a ComponentApplication that are found by reflection.
 * The constructor scans the application's instance methods once for ScriptActionAttribute and
 * builds a name-to-descriptor map. Dispatch looks up the requested name and fills the ticker, file
 * and callback slots of an argument array. It then invokes the method and converts the return
 * value into a ScriptResult, which it hands to the host hook. Results reported through the
 * callback are sent back on the dispatcher of the thread that started the call.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using System.Windows;
using System.Windows.Threading;

namespace BelreVo.Platform.ApplicationInterface.Scripting
{
    internal class ScriptingDispatcher
    {
        private ComponentApplication componentApp;
        private Type appType;
        private IDictionary<string, ScriptActionDescriptor> actionMap;
        private IHostHook hostHook;

        internal IEnumerable<ScriptActionDescriptor> AvailableActions => actionMap.Values;

        internal ScriptingDispatcher( ComponentApplication componentApp, IHostHook hostHook )
        {
            // Lookup ignores case, so "Refresh" and "refresh" select the same action.
            actionMap = new Dictionary<string, ScriptActionDescriptor>( StringComparer.InvariantCultureIgnoreCase );
            this.componentApp = componentApp;
            appType = componentApp.GetType();
            this.hostHook = hostHook;
            ReflectActionDescriptors();
        }

        private void ReflectActionDescriptors()
        {
            var flags = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance;

            foreach ( var method in appType.GetMethods( flags ) )
            {
                var targetActions = method.GetCustomAttributes( typeof( ScriptActionAttribute ), true );
                
                if ( targetActions.Length > 0 )
                {
                    // Only the first ScriptActionAttribute returned for a method is used.
                    var action = ( ScriptActionAttribute )targetActions[ 0 ];
                    var actionDesc = ScriptActionDescriptor.Create( method, action );

                    // A null descriptor from the factory is skipped. If a later method has the
                    // same action name, it replaces the earlier entry.
                    if ( actionDesc != null )
                    {
                        actionMap[ actionDesc.Name ] = actionDesc;
                    }
                }
            }
        }

        internal void Dispatch( string action, IApplicationState args, string ticker, string file )
        {
            ScriptActionDescriptor sa;

            // An unknown action is reported to the host as an error naming the application type
            // and the action, and nothing is invoked.
            if ( !actionMap.TryGetValue( action, out sa ) )
            {
                var failRes = ScriptResult.Error( 
                    string.Format( ScriptingMessages.DispatchNoSuchMethod, appType, action ) );
                hostHook.ScriptActionComplete( failRes );
                return;
            }

            // Parameters not marked as ticker, file or callback are passed as null.
            var argValues = new object[ sa.Method.GetParameters().Length ];

            if ( sa.TickerParameterIndex != null )
            {
                argValues[ sa.TickerParameterIndex.Value ] = ticker;
            }

            if ( sa.FileParameterIndex != null )
            {
                argValues[ sa.FileParameterIndex.Value ] = file;
            }

            if ( sa.CallbackParameterIndex != null )
            {
                // Captures the calling thread's dispatcher so that a result reported later from a
                // worker thread can be routed back to it.
                var dispatchThread = Dispatcher.CurrentDispatcher;
                ScriptResultCallback cb = 
                    ( res ) => 
                    { 
                        DoResultCallback( dispatchThread, res ); 
                    };
                argValues[ sa.CallbackParameterIndex.Value ] = cb;
            }

            object returned = null;
            try
            {
                // Exceptions thrown inside the action arrive wrapped in TargetInvocationException.
                // The inner exception's message becomes the error sent to the host.
                returned = sa.Method.Invoke( componentApp, argValues );
            }
            catch ( TargetInvocationException ticked )
            {
                hostHook.ScriptActionComplete( ScriptResult.Error( ticked.InnerException ) );
                return;
            }

            // With None, nothing is reported here, so completion has to arrive another way, such
            // as through the callback.
            switch ( sa.ReturnStrategy )
            {
                case ScriptActionReturnStrategy.Void:
                    hostHook.ScriptActionComplete( ScriptResult.Ok );
                    break;
                case ScriptActionReturnStrategy.Boolean:
                    // A true return becomes Ok, and a false return becomes an error with a fixed
                    // message.
                    if ( ( bool )returned )
                    {
                        hostHook.ScriptActionComplete( ScriptResult.Ok );
                    }
                    else
                    {
                        hostHook.ScriptActionComplete( 
                            ScriptResult.Error( ScriptingMessages.DispatchScriptReturnedFalse ) );
                    }
                    break;
                case ScriptActionReturnStrategy.Result:
                    var r = ( ScriptResult )returned;
                    // A null ScriptResult is turned into an error instead of being passed to the
                    // host.
                    if ( r == null )
                    {
                        hostHook.ScriptActionComplete( 
                            ScriptResult.Error( ScriptingMessages.DispatchScriptReturnedNull ) );
                    }
                    else
                    {
                        hostHook.ScriptActionComplete( r );
                    }
                    break;
                case ScriptActionReturnStrategy.None:
                default:
                    break;
            }
        }

        private void DoResultCallback( Dispatcher dispatcher, ScriptResult result )
        {
            // A callback invoked with null still completes the action, but as an error.
            if(result == null)
            {
                result = ScriptResult.Error( ScriptingMessages.DispatchCallbackReturnedNull );
            }

            // On the captured dispatcher's own thread, the host is called directly. From any other
            // thread, Invoke blocks the caller until the host call has run on that dispatcher.
            if ( Dispatcher.FromThread( System.Threading.Thread.CurrentThread ) == dispatcher )
            {
                hostHook.ScriptActionComplete( result );
            }
            else
            {
                dispatcher.Invoke( () =>
                    {
                        hostHook.ScriptActionComplete( result );
                    }
                );
            }
        }
    }
}
