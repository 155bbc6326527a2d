/*
 * Exposes the CACCESS codes and the employee flag from the raw payload, reading both on first use
 * through a Lazy. HasCode reverses its meaning for employees: they hold every code except those
 * listed with a leading "-". Example: an employee whose list holds "-ABC" gets false for "ABC" and
 * true for "XYZ". A non-employee only holds the codes that are listed.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.DataServices
{
    public sealed class CAccessInfo
    {
        private readonly Lazy<CAccessInfoData> lazyCAccessInfoData;

        public IEnumerable<string> Codes 
        {
            get { return lazyCAccessInfoData.Value.CodesData; }
        }

        public bool HasCode(string code)
        {            
            if(lazyCAccessInfoData.Value.IsEmployeeData)
            {
                return !Codes.Contains("-" + code);
            }

            return Codes.Contains(code);
        }

        internal CAccessInfo(RawAlvatecAdminData rawAlvatecAdminData)
        {
            // Nothing is parsed here; the JSON is deserialized the first time Codes or HasCode is
            // read.
            lazyCAccessInfoData = new Lazy<CAccessInfoData>(() =>
            {
                return new CAccessInfoData(
                    new HashSet<string>(rawAlvatecAdminData.GetRawAlvatecAdminData("CACCESS")),
                     rawAlvatecAdminData.Has("USER_TYPE", "EMPLOYEE"));
            });
        }

        private class CAccessInfoData
        {
            public IEnumerable<string> CodesData { get; private set; }
            public bool IsEmployeeData { get; private set; }

            public CAccessInfoData(IEnumerable<string> codesData, bool isEmployeeData)
            {
                this.CodesData = codesData;
                this.IsEmployeeData = isEmployeeData;
            }
        }
    }
}
