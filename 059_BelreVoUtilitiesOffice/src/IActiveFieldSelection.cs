/*
 * Adds name, format, formula, GUID, value and syntax text to an active-object selection.
 */
using System;

namespace BelreVo.Utilities.Office
{
    public interface IActiveFieldSelection : IActiveObjectSelection
    {
        string Name { get; }
        string Format { get; }
        string Formula { get; }
        string Guid { get; }
        string Value { get; }
        string Syntax { get; }
    }
}
