/*
 * Marks the parameter of a script action method that receives the ticker or file string passed at
 * dispatch time; each is allowed once per parameter and is not inherited.
 */
using System;

namespace BelreVo.Platform.ApplicationInterface.Scripting
{
    [AttributeUsage( AttributeTargets.Parameter, Inherited = false, AllowMultiple=false )]
    public sealed class ScriptTickerParameterAttribute : Attribute
    {
        public ScriptTickerParameterAttribute()
            : base()
        {
        }
    }

    [AttributeUsage( AttributeTargets.Parameter, Inherited = false, AllowMultiple = false )]
    public sealed class ScriptFileParameterAttribute : Attribute
    {
        public ScriptFileParameterAttribute()
            : base()
        {
        }
    }

}
