/*
 * Holds the fields of one request from the browser page. getValue is 1 for a read and 0 for a
 * write. The constructor sets -1, so a request without getValue is neither.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace QuickReportUI
{
    class QRBrowserJsonRequest
    {
        public QRBrowserJsonRequest()
        {
            getValue = -1; //undef
        }
        public int getValue
        {
            get;
            set;
        }
        public string type
        {
            get;
            set;
        }
        public string filename
        {
            get;
            set;
        }
        public string data
        {
            get;
            set;
        }
        public string option
        {
            get;
            set;
        }
        public string status
        {
            get;
            set;
        }

    }
}
