using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// An internal base class for <em>every</em> object in the Model namespace
    /// </summary>
    public abstract class ModelObject : ObservableObject
    {
        /// <summary>
        /// The internal constructor keeps subclasses inside this assembly.
        /// </summary>
        internal ModelObject()
        { }
    }
}
