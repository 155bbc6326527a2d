using System.Runtime.InteropServices;

namespace BelreVo.Interop.CoiDirector
{
    /// <summary>
    /// The director as its components see it (their back pointer, and what the ProgId
    /// "BelreVo.CoiDirector" gives): the host application, event routing and the COI settings that
    /// the ribbon's dynamic callbacks read.
    /// </summary>
    [ComVisible(true), Guid("A5EF9ACD-5C1F-4DEC-A14C-536F7B2D807B"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface ICoiDirectorInternal
    {
        /// <summary>
        /// The Office application the director was connected to.
        /// </summary>
        [DispId(1)]
        CoiContext Context { get; }

        /// <summary>
        /// Hands the event at once to the component that handles its ActionID; returns when that
        /// component is done.
        /// </summary>
        [DispId(2)]
        void PostCoiEvent(ICoiEvent coiEvent);

        /// <summary>
        /// As PostCoiEvent, but only when the component that handles the ActionID is loaded in this
        /// application; false when none is, and nothing was posted.
        /// </summary>
        [DispId(3)]
        bool PostEventIfComponentLoaded(ICoiEvent coiEvent);

        [DispId(4)]
        void SetSetting(string name, object value);

        /// <summary>
        /// The value last set under the name, or null.
        /// </summary>
        [DispId(5)]
        object GetSetting(string name);

        /// <summary>
        /// The window handle of the host's active window, 0 when it has none.
        /// </summary>
        [DispId(6)]
        int GetActiveWindow();
    }

    /// <summary>
    /// The director's queue: events submitted here are checked against the action map (pruned by
    /// the user's rights) and run in order once the director is no longer busy with another event.
    /// </summary>
    [ComVisible(true), Guid("C70877C6-D70B-47CD-95C8-2B7427C27DE5"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface ICoiDirectorBatcher
    {
        [DispId(1)]
        void SubmitEvent(ICoiEvent coiEvent);
    }

    /// <summary>
    /// The ribbon (Office 2007 and later) side of the director.
    /// </summary>
    [ComVisible(true), Guid("ED10CD8B-B799-4FA6-8E3C-79AA57618C5A"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface ICoiDirectorOffice12DynamicMenuing
    {
        /// <summary>
        /// Makes the ribbon ask its callbacks again for this control, e.g. after a setting changed.
        /// </summary>
        [DispId(1)]
        void InvalidateControl(string controlId);
    }
}
