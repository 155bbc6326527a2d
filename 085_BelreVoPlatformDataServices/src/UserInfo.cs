/*
 * Presents names, employee flag, user, serial and login status from the raw payload, all built
 * together on first access through a Lazy. Each name field takes the first entry of its list, and
 * is null when the item is absent or empty. User and Serial come from the key that
 * RawAlvatecAdminData parsed in its constructor, not from the item lists. RealTimeStatus is parsed
 * from the numeric MQ_LOGIN_STATUS entry.
 */
using System;
using System.Linq;

namespace BelreVo.Platform.DataServices
{    
    public sealed class UserInfo
    {        
        private readonly Lazy<UserInfoData> lazyUserInfoData;

        public string FirstName { get { return lazyUserInfoData.Value.FirstNameData; } }
        public string MiddleName { get { return lazyUserInfoData.Value.MiddleNameData; } }
        public string LastName { get { return lazyUserInfoData.Value.LastNameData; } }
        public bool IsEmployee { get { return lazyUserInfoData.Value.IsEmployeeData; } }
        public string User { get { return lazyUserInfoData.Value.UserData; } }
        public string Serial { get { return lazyUserInfoData.Value.SerialData; } }
        public RealTimeStatusModes RealTimeStatus { get { return lazyUserInfoData.Value.RealTimeStatusData; } }

        internal UserInfo(RawAlvatecAdminData rawAlvatecAdminData)
        {
            // Reading any single property builds every field, so one lookup triggers the JSON
            // parse and all the item lookups.
            lazyUserInfoData = new Lazy<UserInfoData>(() =>
            {
                return new UserInfoData(
                    rawAlvatecAdminData.GetRawAlvatecAdminData("FIRST_NAME") == null ? null : rawAlvatecAdminData.GetRawAlvatecAdminData("FIRST_NAME").FirstOrDefault(),
                    rawAlvatecAdminData.GetRawAlvatecAdminData("MIDDLE_NAME") == null ? null : rawAlvatecAdminData.GetRawAlvatecAdminData("MIDDLE_NAME").FirstOrDefault(),
                    rawAlvatecAdminData.GetRawAlvatecAdminData("LAST_NAME") == null ? null : rawAlvatecAdminData.GetRawAlvatecAdminData("LAST_NAME").FirstOrDefault(),
                    rawAlvatecAdminData.Has("USER_TYPE", "EMPLOYEE"),
                    rawAlvatecAdminData.User,
                    rawAlvatecAdminData.Serial,
                    GetRealTimeStatus(rawAlvatecAdminData));
            });
        }

        /// <summary>
        /// A missing item becomes "0". An empty list gives null, and a non-numeric value also fails
        /// TryParse and leaves 0; all of these map to InformationUnavailable. Numbers outside 0 to
        /// 3 are cast unchanged, so "7" yields an undefined enum value of 7.
        /// </summary>
        private RealTimeStatusModes GetRealTimeStatus(RawAlvatecAdminData rawAlvatecAdminData)
        {
            var intValue = 0;
            Int32.TryParse(rawAlvatecAdminData.GetRawAlvatecAdminData("MQ_LOGIN_STATUS") == null ? "0" : rawAlvatecAdminData.GetRawAlvatecAdminData("MQ_LOGIN_STATUS").FirstOrDefault(), out intValue);
            return (RealTimeStatusModes)intValue;
        }

        private class UserInfoData
        {
            public string FirstNameData { get; private set; }
            public string LastNameData { get; private set; }
            public string MiddleNameData { get; private set; }
            public bool IsEmployeeData { get; private set; }
            public string UserData { get; private set; }
            public string SerialData { get; private set; }
            public RealTimeStatusModes RealTimeStatusData { get; private set; }

            /// <summary>
            /// The parameters come in first, middle, last order, unlike the property declarations;
            /// the values are assigned by name, so callers must keep that order.
            /// </summary>
            public UserInfoData(string firstNameData, string middleNameData, string lastNameData, bool isEmployeeData, string userData, string serialData, RealTimeStatusModes realTimeStatusData)
            {
                FirstNameData = firstNameData;
                LastNameData = lastNameData;
                MiddleNameData = middleNameData;
                IsEmployeeData = isEmployeeData;
                UserData = userData;
                SerialData = serialData;
                RealTimeStatusData = realTimeStatusData;
            }
        }
    }
}
