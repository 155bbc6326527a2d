using System.Runtime.InteropServices;

namespace BelreVo.Interop.CoiDirector
{
    /// <summary>
    /// An event handed through the director: the ActionID that routes it and a bag of named
    /// properties that carry its arguments there and its results back.
    /// </summary>
    [ComVisible(true), Guid("042CBD8B-7DDB-46C5-9103-D5059E781237"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface ICoiEvent
    {
        [DispId(1)]
        string ActionID { get; set; }

        /// <summary>
        /// Adds the property, or replaces its value when the name is already there.
        /// </summary>
        [DispId(2)]
        void SetProperty(string name, object value);

        /// <summary>
        /// Throws when the event holds no property of that name; ICoiEvent2.PropertyExists asks first.
        /// </summary>
        [DispId(3)]
        object GetProperty(string name);
    }

    [ComVisible(true), Guid("F9342BDE-92E8-4B8F-85C5-BE84C5FA979E"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface ICoiEvent2 : ICoiEvent
    {
        [DispId(4)]
        bool PropertyExists(string name);
    }
}
