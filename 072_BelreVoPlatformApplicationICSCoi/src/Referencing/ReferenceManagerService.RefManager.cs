using System;
using BelreVo.Interop.apw.ReferenceManager;
using BelreVo.Interop.apwReferenceManager;

namespace BelreVo.Platform.Application.ICS.Coi.Referencing
{
    sealed partial class ReferenceManagerService
    {
        /// <summary>
        /// The program's reference manager (the document's named references), or null when it
        /// cannot be created.
        /// </summary>
        private static IReferenceManager TryCreateReferenceManager() {
            try {
                return new RefManagerClass();
            }
            catch (Exception e) {
                Log.Error("Failed to create the reference manager", e);
                return null;
            }
        }
    }
}
