using System;

namespace BelreVo.Utilities.Office.ReferenceManagerWrapper
{
    public sealed partial class ReferenceManager
    {
        /// <summary>
        /// The native reference manager; false, with the error logged, when it can't be made.
        /// </summary>
        private static bool TryGetApwReferenceManager(out Interop.apwReferenceManager.RefManagerClass referenceManager)
        {
            try
            {
                referenceManager = new Interop.apwReferenceManager.RefManagerClass();
                return true;
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
                referenceManager = null;
                return false;
            }
        }
    }
}
