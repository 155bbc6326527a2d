using System;
using System.Runtime.InteropServices;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.BelreVo_API;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Excel;
using BelreVo.LEO.CoiHook.Properties;
using Marshal = System.Runtime.InteropServices.Marshal;

namespace BelreVo.LEO.CoiHook
{
    // This class is the holder for the IBelreVo4 interface.
    internal class FendemexHolder
    {
        private IBelreVo4 _fdsApi;

        /// <summary>
        /// The API interface being held by this object.
        /// </summary>
        public IBelreVo4 FdsApi => _fdsApi;

        /// <summary>
        /// Enables use of FDS API.
        /// </summary>
        /// <returns> true if able to run FENDEMEX GetOnline method, false otherwise</returns>
        public bool GetOnline()
        {
            try
            {
                // The reference is renewed before every connection attempt so a stale COM object
                // is replaced before GetOnline is called on it.
                RenewReference();
                _fdsApi.GetOnline();
                FendemexApi.AllowSetForegroundWindow(_fdsApi);
            }
            catch (Exception e)
            {
                // Any failure, including the user cancelling the sign-in, is logged and shown as
                // one error message and reported as false rather than thrown.
                Log.Error("Unable to connect to BelreVo, possibly due to user cancel", e);
                CustomDialog.ShowError(Resources.FendemexErrMsg);
                return false;
            }
            return true;
        }

        public void RenewReference()
        {
            FendemexApi.RenewFendemexReference(ref _fdsApi, Constants.ProductName);
        }
    }
}
