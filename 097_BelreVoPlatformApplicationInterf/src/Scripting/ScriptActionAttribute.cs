using System;

namespace BelreVo.Platform.ApplicationInterface.Scripting
{
    /// <summary>
    /// Marks a method of a ComponentApplication as the script action of the given name, which the
    /// host runs through RunScriptAction and lists through EnumScriptActions.
    /// </summary>
    [AttributeUsage( AttributeTargets.Method, Inherited = true, AllowMultiple = false )]
    public sealed class ScriptActionAttribute : Attribute
    {
        public ScriptActionAttribute( string name )
            : base()
        {
            Name = name;
        }

        public string Name { get; private set; }
    }
}
