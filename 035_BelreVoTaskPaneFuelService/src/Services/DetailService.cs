/*
 * Holds two service calls used for formula detail: formula_arg_refresh refreshes one argument of a
 * formula, and detail_tab_master fetches detail data for a formula in a cell. Each call builds its
 * argument object, sends it through ServiceManager.ServiceRequest and deserializes the JSON reply.
 * A failed request or parse is logged, and the default object created at the start is returned
 * instead.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.FuelService.Services;

namespace BelreVo.TaskPane.FuelService.Services
{
    public class ArgRefreshArgs : ServiceArgsBase
    {
        public string Formula { get; set; }
        public string ArgumentID { get; set; }
        public string ArgumentValue { get; set; }
        public bool IsScreening { get; set; }
        public ArgRefreshArgs(string formula, string argumentID, string argumentValue, bool isScreening)
        {
            Formula = formula;
            ArgumentID = argumentID;
            ArgumentValue = argumentValue;
            IsScreening = isScreening;
        }
    }

    static class ArgRefreshService
    {
        internal static ArgRefreshInfo FormulaArgRefresh(ArgRefreshArgs args)
        {
            var result = new ArgRefreshInfo();
            try
            {
                var newResults = JsonConvert.DeserializeObject<ArgRefreshInfo>(ServiceManager.ServiceRequest("formula_arg_refresh", args));
                // A null reply keeps the empty ArgRefreshInfo, and SetupArgumentIds runs on
                // whichever object is kept. If the request or parse throws, SetupArgumentIds is
                // skipped and the empty object is returned without it.
                if (newResults != null)
                    result = newResults;

                result.SetupArgumentIds();
            }
            catch (Exception e)
            {
                ServiceManager.LogException(e);
            }
            return result;
        }
    }

    public class DetailServiceArgs : ServiceArgsBase
    {
        private const int CurrentVersion = 1;

        /// <summary>
        /// fqlFormula and fqlFormulaForDisplay are stored as Formula and FormulaForDisplay. Both
        /// offsets come before symbol in the parameter list.
        /// </summary>
        public DetailServiceArgs(string fqlFormula, string fqlFormulaForDisplay, int arrayRowOffset, int arrayColumnOffset, string symbol, int cellContext, string rawFormula, Dictionary<string, CellReferenceValue> cellReferences) :
            base(CurrentVersion)
        {
            Formula = fqlFormula;
            FormulaForDisplay = fqlFormulaForDisplay;
            ArrayRowOffset = arrayRowOffset;
            ArrayColumnOffset = arrayColumnOffset;
            Symbol = symbol;
            CellContext = cellContext;
            RawFormula = rawFormula;
            CellReferences = cellReferences;
        }

        public string Formula { get; private set; }

        public string FormulaForDisplay { get; private set; }

        public string Symbol { get; private set; }

        public int ArrayRowOffset { get; private set; }

        public int ArrayColumnOffset { get; private set; }

        public int CellContext { get; private set; }

        /// <summary>
        /// RawFormula and CellReferences have public setters, unlike the other properties, so they
        /// can be changed after construction.
        /// </summary>
        public string RawFormula { get; set; }

        public Dictionary<string, CellReferenceValue> CellReferences { get; set; }
    }

    static class DetailService
    {
        internal static DetailServiceData DetailTabMaster(DetailServiceArgs args)
        {
            var result = new DetailServiceData();

            try
            {
                // A successful call returns the deserialized value as is. The empty
                // DetailServiceData is returned only when an exception is logged.
                result = IntDecimalJsonConvert.DeserializeObject<DetailServiceData>(ServiceManager.ServiceRequest("detail_tab_master", args));
            }
            catch (Exception e)
            {
                ServiceManager.LogException(e);
            }
            return result;
        }
    }
}
