/*
 * Builds a RequestBenchmarkMenus request that carries Menus as the MENU_IDS argument; the property
 * simply reads and writes the _menus field.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Service
{
    public class FetchBenchmarkMenuRequest : IcsServiceRequest
    {
        #region Constants
        private const string FunctionName = "RequestBenchmarkMenus";
        #endregion

        #region Properties

        public string Menus
        {
            get { return _menus; }
            set { _menus = value; }
        }

        /// <summary>
        /// Menus is sent even when null; the Torvozo protocol copies these entries after FUNCTION,
        /// so a RawArguments entry with the same key would replace it.
        /// </summary>
        public override IDictionary<string, string> Arguments
        {
            get
            {
                IDictionary<string, string> args = new Dictionary<string, string>();

                args["MENU_IDS"] = Menus;

                return args;
            }
        }

        public override string Function
        {
            get { return FunctionName; }
        }
        #endregion

        #region Members

        private string _menus;

        #endregion

        public FetchBenchmarkMenuRequest()
        { }
    }
}
