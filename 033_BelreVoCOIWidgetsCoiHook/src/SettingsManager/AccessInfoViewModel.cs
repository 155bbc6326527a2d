/*
 * Loads the current user's access codes from the data service in the background and exposes
 * feature-availability flags for the settings UI to bind to. The constructor starts the load and
 * keeps the task so other code can await it. Until the load finishes, every code check reads
 * false. When the load ends, whether it succeeded or failed, the dependent properties are
 * announced again and the load screen is hidden.
 */
using BelreVo.Interop.DataService;
using BelreVo.Utilities.Office;
using System;
using BelreVo.Utilities.Atlas;
using System.Threading.Tasks;

namespace BelreVo.COIWidgets.CoiHook.SettingsManager
{
    public class AccessInfoViewModel : ViewModelBase
    {
        readonly IFdsAdminService _fdsAdmin;
        /// <summary>
        /// Completes only after the property notifications and the ShowLoadScreen update at the end
        /// of LoadCaccess.
        /// </summary>
        internal readonly Task LoadCaccessTask;
        /// <summary>
        /// Stays null if the load fails, so Enabled returns false for every code.
        /// </summary>
        private ICAccessInfo _cAccessInfo = null;
        private bool _showLoadScreen = true;

        public AccessInfoViewModel(IFdsAdminService fdsAdmin)
        {
            _fdsAdmin = fdsAdmin;
            LoadCaccessTask = LoadCaccess();
        }

        private async Task LoadCaccess()
        {
            try
            {
                _cAccessInfo = await _fdsAdmin.GetCAccessInfoAsync();
            }
            catch (Exception e)
            {
                Log.Error("Exception thrown while attempting to load CAccess: ", e);
            }

            OnPropertyChanged("IsActiveGraphAvailable");
            OnPropertyChanged("IsActiveFieldAvailable");
            OnPropertyChanged("IsExecUser");
            OnPropertyChanged("IsActiveFieldAvailableInExcel");
            OnPropertyChanged("IsActiveFieldAvailableInWordOrPowerPoint");
            // Cleared even when the load failed, so the UI stops waiting either way.
            ShowLoadScreen = false;
        }

        public bool ShowLoadScreen
        {
            get
            {
                return _showLoadScreen;
            }
            set
            {
                _showLoadScreen = value;
                OnPropertyChanged("ShowLoadScreen");
            }
        }

        private bool Enabled(string code)
        {
            try
            {
                return _cAccessInfo?.HasCode(code) ?? false;
            }
            catch (Exception e)
            {
                Log.Error("Exception thrown while attempting to check CAccess: ", e);
                return false;
            }
        }

        public bool IsActiveGraphAvailable
        {
            get { return HasAccessAsNonExecUser("00AG2"); }
        }

        public bool IsActiveFieldAvailable
        {
            get { return IsActiveFieldAvailableInExcel || IsActiveFieldAvailableInWordOrPowerPoint; }
        }

        public bool IsActiveFieldAvailableInExcel
        {
            get { return AtlasProductValidity.IsAtlasFeatureActive("ActiveFieldsExcel"); }
        }

        public bool IsActiveFieldAvailableInWordOrPowerPoint
        {
            get { return AtlasProductValidity.IsAtlasFeatureActive("ActiveFieldsWordPPT"); }
        }

        public bool HasAccessAsNonExecUser(string caccess)
        {
            return Enabled(caccess) && !IsExecUser;
        }

        public bool IsExecUser
        {
            // True only when both 00NEL and 00REF are present and 00INHOUSE is absent. For
            // example, a user holding all three codes is not an exec user, and is therefore not
            // refused by HasAccessAsNonExecUser.
            get { return Enabled("00NEL") && Enabled("00REF") && !Enabled("00INHOUSE"); }
        }
    }
}
