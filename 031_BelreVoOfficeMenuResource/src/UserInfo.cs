/*
 * Holds the identity and access rights of the current user for the prune rules: the upper-cased
 * username and serial, the caccess set with its in-house flag, and the product-validity rights.
 * One constructor fetches the caccess data from DataService during construction and throws if that
 * fails. The other takes all rights as given.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;
using BelreVo.Utilities.Atlas;
using BelreVo.Interop.DataService;

namespace BelreVo.Office.MenuResource
{
    public class UserInfo
    {
        public CaccessInfo CaccessInfo { get; set; }
        public ApvInfo ApvInfo { get; set; }
        public string Username { get; set; }
        public string Serial { get; set; }
        public bool IsMorphed { get; set; }
        public UserInfo(string username, string serial, bool isMorphed)
        {
            // Both values are upper-cased so that substituted text uses one casing; a null
            // argument throws here.
            Username = username.ToUpperInvariant();
            Serial = serial.ToUpperInvariant();
            IsMorphed = isMorphed;
            CaccessInfo = getCaccessInfo();
            // A null list makes ApvInfo defer each check to AtlasProductValidity.
            ApvInfo = new ApvInfo(null, AtlasProductValidity.IsInhouseUser);

        }

        public UserInfo(CaccessInfo caccessInfo, string username, string serial, bool isMorphed, ApvInfo apvInfo)
        {
            Username = username.ToUpperInvariant();
            Serial = serial.ToUpperInvariant();
            IsMorphed = isMorphed;
            CaccessInfo = caccessInfo;
            ApvInfo = apvInfo;
        }

        private CaccessInfo getCaccessInfo()
        {
            Log.Debug($"Start to fetch caccess through DataService...");
            var executor = new Executor();
            IRequest request = executor.CreateRequest("FDSAdmin", "CACCESS&USER_TYPE");
            request.SetAllowResync(false);
            request.AuthDialogTimeout = 0;

            IResponse response = executor.Execute(request);
            if (!response.RequestSucceeded())
            {
                Log.Error("Failed to fetch user's caccess through DataService");
                throw new Exception("DataService API failed when trying to fetch user's caccess");
            }

            // The reply is keyed by a single account name whose value holds CACCESS and USER_TYPE
            // arrays, and only the first property is read. Example:
            // {"acct":{"CACCESS":["A","B"],"USER_TYPE":["employee"]}} gives the set {A, B}.
            // Because "employee" matches "EMPLOYEE" after upper-casing, the user is in-house.
            var jsonObj = JObject.Parse(response.DataAsString);
            var enumerator = jsonObj.Properties().GetEnumerator();
            enumerator.MoveNext();
            var acountName = enumerator.Current.Name;
            var caccessList = jsonObj[acountName]["CACCESS"].ToObject<HashSet<string>>();   
            
            var userType = jsonObj[acountName]["USER_TYPE"][0].ToObject<string>().ToUpperInvariant();
            bool isInHouse = userType == "EMPLOYEE" ? true : false ;
            Log.Debug($"Caccess list is successfully retrieved");

            return new CaccessInfo(caccessList, isInHouse);
        }
    }
}
