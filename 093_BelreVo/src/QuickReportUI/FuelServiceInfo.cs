/*
 * Maps a query-engine keyword to a fuel service name, falling back to DefaultServiceName, which
 * starts as "qr_service", when no entry matches.
 */
using System.Collections.Generic;

namespace QuickReportUI
{
    class FuelServiceInfo
    {
        public class QRQueryEngine
        {
            public string Keyword { get; set; }
            public string FuelServiceName { get; set; }
        }

        public string DefaultServiceName { get; set; }
        public List<QRQueryEngine> LsQrQueryEngines { get; set; }

        public FuelServiceInfo()
        {
            DefaultServiceName = "qr_service";
            LsQrQueryEngines = new List<QRQueryEngine>();
        }

        /// <summary>
        /// Scans the list in order, so with duplicate keywords the first entry wins; a null keyword
        /// matches an entry whose Keyword is null.
        /// </summary>
        public string GetServiceName(string sQREngineKeyword)
        {
            foreach ( QRQueryEngine engine in LsQrQueryEngines)
            {
                if ( engine.Keyword == sQREngineKeyword)
                {
                    return engine.FuelServiceName;
                }
            }
            return DefaultServiceName;
        }
    }
}
