using System;
using EvtaTra;
using EvtaTra.Utilities;

namespace DMUtilities
{
    /// <summary>
    /// Using COM object with yield return for IEnumerable may run into leaking because garbage collector
    /// May not immediately release the COM object.
    /// 
    /// This wrapper is supposed to nudge Garbage collector to release the COM object immediately after
    /// The wrapper is exhausted from the use.
    /// 
    /// </summary>
    public class AutoReleaseComObjectWrapper: DisposableBase
    {
        /// <summary>
        /// A null object is accepted with a warning; disposing it then releases nothing.
        /// </summary>
        public AutoReleaseComObjectWrapper(object comObject)
        {
            if (comObject == null)
                Logger.LogWarning("The com object is not passed into auto release wrapper.");
            
            ComObject = comObject;
        }


        protected AutoReleaseComObjectWrapper()
        {
            
        }

        public object ComObject { get; protected set; }

        /// <summary>
        /// Release errors are logged rather than thrown, since this can run from the finalizer.
        /// </summary>
        protected override void OnDispose()
        {
            try
            {
                if (ComObject != null)
                    ComObjectReleaser.Release(ComObject);
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to auto release COM object", e);
            }
        }

        /// <summary>
        /// A backstop for wrappers that were never disposed; the release then happens on the
        /// finalizer thread.
        /// </summary>
        ~AutoReleaseComObjectWrapper()
        {
            Dispose();
        }
    }
}
