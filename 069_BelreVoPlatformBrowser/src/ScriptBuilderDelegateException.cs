/*
 * An exception for script-builder failures; the second constructor keeps the cause as
 * InnerException.
 */
using System;

namespace BelreVo.Platform.Browser
{
    public class ScriptBuilderDelegateException : Exception
    {
        public ScriptBuilderDelegateException(string message) : base(message)
        {
        }

        public ScriptBuilderDelegateException(string message, Exception ex) : base(message, ex)
        {
        }
    }
}
