/*
 * Parses a nested error string into a chain of ScriptError objects, one per level of braces, and
 * exposes the innermost text as Message.
 */
using System.Text.RegularExpressions;

namespace ScriptBuilder
{
    class ScriptError
    {
        public string errorType;
        public string location;
        public string source;
        string _message;
        public ScriptError innerError;

        /// <summary>
        /// Example: T|L|{boom}|source:"a"] gives type T, location L, inner text boom, and source
        /// source:"a"].
        /// </summary>
        static Regex errRegex = new Regex(@"^(?:(?<type>[^|]*)\|)?(?<loc>[^|{]*)\|\{(?<innerError>.*)\}\|(?<source>source\:.*""\])$");

        public ScriptError()
        {
            errorType = location = source = _message = "";
            innerError = null;
        }

        public static ScriptError ParseScriptError(string strError)
        {
            string cur = strError;
            Match curMatch = errRegex.Match(cur);
            var ret = new ScriptError();
            ScriptError errObj = ret; 
            // Each match fills the current level and then matches the inner text. A child is added
            // only when that text matches again, so the last unmatched text becomes the deepest
            // message, and a string that never matches becomes the whole message of ret.
            while (curMatch.Success)
            {
                if(curMatch.Groups["type"].Success)
                    errObj.errorType = curMatch.Groups["type"].Value;
                errObj.location = curMatch.Groups["loc"].Value;
                errObj.source = curMatch.Groups["source"].Value;
                cur = curMatch.Groups["innerError"].Value;
                curMatch = errRegex.Match(cur);
                if (curMatch.Success)
                {
                    errObj.innerError = new ScriptError();
                    errObj = errObj.innerError;
                }
            }
            errObj._message = cur;
            return ret;
        }

        public string Message
        {
            get
            {
                if (_message.Length > 0)
                    return _message;
                else
                {
                    if (innerError != null)
                        return innerError.Message;
                    else
                        return "";
                }
            }
        }
    }
}
