/*
 * Create checks a method once and returns a descriptor that records the name, which of its
 * parameters take the ticker, the file and the result callback, and how its return value is turned
 * into a result; if the signature cannot be dispatched it logs a warning and returns null.
 * ReadParameters must run before ReadReturnStrategy, because the return check reads
 * CallbackParameterIndex. Each index is a parameter's Position and stays null when the method has
 * no such parameter.
 */
using System;
using System.Reflection;

namespace BelreVo.Platform.ApplicationInterface.Scripting
{
    /// <summary>
    /// A method marked ScriptAction, checked once: which parameters take the ticker, the file and the
    /// result callback, and how its return value becomes a ScriptResult.
    /// </summary>
    internal class ScriptActionDescriptor
    {
        internal string Name { get; private set; }

        internal MethodInfo Method { get; private set; }

        internal int? TickerParameterIndex { get; private set; }

        internal int? FileParameterIndex { get; private set; }

        internal int? CallbackParameterIndex { get; private set; }

        internal ScriptActionReturnStrategy ReturnStrategy { get; private set; }

        /// <summary>
        /// Returns null, and logs why, when the method's signature cannot be dispatched.
        /// </summary>
        internal static ScriptActionDescriptor Create( MethodInfo method, ScriptActionAttribute action )
        {
            // The name comes from the attribute, not the method: a method Refresh marked
            // ScriptAction("Update") is listed as Update.
            var descriptor = new ScriptActionDescriptor { Name = action.Name, Method = method };
            // The ?? runs the return check only when the parameters pass, so only the first error
            // is reported.
            var error = descriptor.ReadParameters() ?? descriptor.ReadReturnStrategy();

            if ( error != null )
            {
                ComponentApplication.Log.Warn( string.Format( "Script action {0} ({1}.{2}) is not available: {3}",
                    action.Name, method.DeclaringType, method.Name, error ) );
                return null;
            }

            return descriptor;
        }

        /// <summary>
        /// A delegate parameter is the callback; any other parameter must take a string, and takes
        /// the ticker or the file when it is marked so.
        /// </summary>
        private string ReadParameters()
        {
            foreach ( var parameter in Method.GetParameters() )
            {
                var type = parameter.ParameterType;

                // A by-ref delegate is tested by its element type so that it is rejected here as
                // an invalid parameter, not as a wrong callback type.
                if ( typeof( Delegate ).IsAssignableFrom( type.IsByRef ? type.GetElementType() : type ) )
                {
                    if ( type.IsByRef )
                    {
                        return ScriptingMessages.ActionDescInvalidParam;
                    }
                    // Only the exact ScriptResultCallback type is accepted; any other delegate
                    // type gets this message.
                    if ( type != typeof( ScriptResultCallback ) )
                    {
                        return ScriptingMessages.ActionDescCallbackReturnMustBeVoid;
                    }
                    if ( CallbackParameterIndex != null )
                    {
                        return ScriptingMessages.ActionDescMultipleCallbackParams;
                    }
                    CallbackParameterIndex = parameter.Position;
                }
                else if ( !type.IsAssignableFrom( typeof( string ) ) )
                {
                    return ScriptingMessages.ActionDescInvalidParamType;
                }
                else if ( parameter.IsDefined( typeof( ScriptTickerParameterAttribute ), false ) )
                {
                    if ( TickerParameterIndex != null )
                    {
                        return ScriptingMessages.ActionDescMultipleTickerParams;
                    }
                    TickerParameterIndex = parameter.Position;
                }
                else if ( parameter.IsDefined( typeof( ScriptFileParameterAttribute ), false ) )
                {
                    if ( FileParameterIndex != null )
                    {
                        return ScriptingMessages.ActionDescMultipleFileParams;
                    }
                    FileParameterIndex = parameter.Position;
                }
            }

            return null;
        }

        /// <summary>
        /// An action with a callback returns nothing and reports through the callback.
        /// </summary>
        private string ReadReturnStrategy()
        {
            var returnType = Method.ReturnType;

            if ( returnType == typeof( void ) )
            {
                // With a callback the result arrives through it, so the strategy is None; without
                // one, a void method maps to Void.
                ReturnStrategy = CallbackParameterIndex == null ? ScriptActionReturnStrategy.Void : ScriptActionReturnStrategy.None;
            }
            else if ( CallbackParameterIndex != null )
            {
                return ScriptingMessages.ActionDescInvalidReturn;
            }
            else if ( returnType == typeof( bool ) )
            {
                ReturnStrategy = ScriptActionReturnStrategy.Boolean;
            }
            else if ( returnType == typeof( ScriptResult ) )
            {
                ReturnStrategy = ScriptActionReturnStrategy.Result;
            }
            else
            {
                return ScriptingMessages.ActionDescInvalidReturn;
            }

            return null;
        }
    }
}
