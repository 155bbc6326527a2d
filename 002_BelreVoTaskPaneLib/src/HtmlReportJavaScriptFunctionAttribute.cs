using System;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// This attribute is set when exposing 
    /// </summary>
    [AttributeUsage(AttributeTargets.Method)]
    public class HtmlReportJavaScriptFunctionAttribute : Attribute
    {
        /// <summary>
        /// Only methods can carry this attribute. Both fields are null unless set where the
        /// attribute is applied.
        /// </summary>
        public string ScriptName;
        public string SubNameSpace;
    }

    /// <summary>
    /// This attribute is set when exposing 
    /// </summary>
    [AttributeUsage(AttributeTargets.Method)]
    public class HtmlReportJavaScriptEventAttribute : Attribute
    {
        public string ScriptName;
        public string SubNameSpace;
    }
}
