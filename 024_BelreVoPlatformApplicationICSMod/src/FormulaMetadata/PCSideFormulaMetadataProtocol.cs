/*
 * Builds formula metadata for a fetch request by running the service's own protocol first and then
 * replacing its value with a JSON payload. Each request argument whose key has the FORMULA_ prefix
 * is parsed as a formula descriptor. GetAddPlotModeTransformation and GetRelativeBaseData each
 * rewrite that descriptor's FQL text around a CHART_PLOT_MODE call, using the parameters of its
 * plot-mode transformation. Both helpers share the same cleanup steps: strip an optional
 * GET_FQL_ARRAY_UQ( key prefix, drop unmatched closing parentheses, the trailing semicolon and all
 * whitespace, then substitute the date and frequency placeholders. The per-formula results are
 * wrapped in a versioned proxy and serialized with Json.NET.
 */
#region Imports
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Linq;

using Newtonsoft.Json;

using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Model.FormulaMetadata.Serialization;
using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms;
using BelreVo.Platform.Application.ICS.Service;
#endregion

namespace BelreVo.Platform.Application.ICS.Model.FormulaMetadata
{
    /// <summary>
    /// Exported through MEF as the protocol for FetchFormulaMetadataResponse with a shared creation
    /// policy, so one instance serves all callers; the class keeps no fields, so calls share no
    /// state.
    /// </summary>
    [PartCreationPolicy(CreationPolicy.Shared)]
    [Export(typeof(IServiceProtocol<FetchFormulaMetadataResponse>))]
    public sealed class PcSideFormulaMetadataProtocol : IServiceProtocol<FetchFormulaMetadataResponse>
    {
        /// <summary>
        /// The request is cast to FetchFormulaMetadataRequest to read its Arguments. Arguments
        /// whose keys lack the FORMULA_ prefix add no entry, so a request with none yields an empty
        /// Formulas list.
        /// </summary>
        public FetchFormulaMetadataResponse Execute(IcsServiceRequest request)
        {
            // The inner protocol runs first and supplies the response object that is returned; a
            // new factory and logging service are created on every call.
            var response = ((IServiceProtocolFactory)new IcsServiceTorvozoProtocolFactory(new DefaultLoggingService())).CreateProtocol<FetchFormulaMetadataResponse>().Execute(request);
            var formulaResponses = new List<FormulaMetadataResponseProtocolSerializationProxy>();

            foreach (var arg in (request as FetchFormulaMetadataRequest).Arguments)
            {
                bool containsPlotMode = false;
                string tranformedFormula = string.Empty;
                string relativeBaseFormula = string.Empty;
                if (arg.Key.StartsWith("FORMULA_"))
                {
                    var baseDescriptor = FormulaDescriptor.CreateFormulaDescriptorFromJsonString(arg.Value);
                    // This checks the parsed formula, so the flag reflects baseDescriptor.
                    if (PlotModeTransformation.ContainsPlotModeTransformation(baseDescriptor.FqlFormula))
                    {
                        containsPlotMode = true;
                    }
                    // Returns the descriptor's FQL unchanged when it has no plot-mode
                    // transformation or its formula is empty, whereas GetRelativeBaseData returns
                    // empty text in that case.
                    tranformedFormula = GetAddPlotModeTransformation(baseDescriptor);

                    relativeBaseFormula = GetRelativeBaseData(baseDescriptor);

                    formulaResponses.Add(new FormulaMetadataResponseProtocolSerializationProxy()
                    {
                        BaseFormulaContainsPlotMode = containsPlotMode,
                        FormulaDescriptor = new FormulaDescriptorSerializationProxy(baseDescriptor.SeriesTransformations, baseDescriptor.FqlFormula),
                        RelativeBaseFormula = relativeBaseFormula,
                        TranformedFormula = tranformedFormula
                    });
                }

            }

            // The version text is fixed at 2.0 and is written under the VERSION key.
            FormulasMetadataResponseProtocolSerializationProxy formulaResponse = new FormulasMetadataResponseProtocolSerializationProxy() {
                Version = "2.0",
                Formulas = formulaResponses
            };

            // Overwrites whatever Value the inner protocol produced with the JSON of all collected
            // entries.
            response.Value = JsonConvert.SerializeObject(formulaResponse);

            return response;
        }

        /// <summary>
        /// Wraps the formula in CHART_PLOT_MODE, passing mode, index value, index date, relative
        /// method, relative ticker and relative data in that order. Example:
        /// GET_FQL_ARRAY_UQ(KEY,PX(A) : varSD,varED,varFRQ); keeps KEY. Its body becomes
        /// PX(A):varSD,varED,varFRQ before placeholder substitution, and the result is rebuilt as
        /// GET_FQL_ARRAY_UQ(KEY,CHART_PLOT_MODE(body,...)) : varSD,varED,varFRQ;.
        /// </summary>
        public static string GetAddPlotModeTransformation(FormulaDescriptor fqlIn)
        {
            // Only the first transformation recognised as plot mode is used; any later ones are
            // ignored.
            var transformation = fqlIn.SeriesTransformations.Transformations.FirstOrDefault(t => PlotModeTransformation.IsPlotModeTransformation(t.Name));

            if (transformation == null || string.IsNullOrEmpty(fqlIn.FqlFormula))
            {
                return fqlIn.FqlFormula;
            }

            var fql = fqlIn.FqlFormula;

            // Each parameter is found by the Name of the map's values, and that entry's Value is
            // the text placed into the rebuilt call.
            var modeValue = transformation.ParameterMap.Params.FirstOrDefault(p => p.Value.Name == "mode").Value.Value;
            var indexValue = transformation.ParameterMap.Params.FirstOrDefault(p => p.Value.Name == "indexValue").Value.Value;
            var indexDateValue = transformation.ParameterMap.Params.FirstOrDefault(p => p.Value.Name == "indexDate").Value.Value;
            var relativeTickerValue = transformation.ParameterMap.Params.FirstOrDefault(p => p.Value.Name == "relativeTicker").Value.Value;
            var relativeDataValue = transformation.ParameterMap.Params.FirstOrDefault(p => p.Value.Name == "relativeData").Value.Value;
            var relativeMethod = transformation.ParameterMap.Params.FirstOrDefault(p => p.Value.Name == "relativeMethod").Value.Value;

            var chartPlotModePrefix = "GET_FQL_ARRAY_UQ(";
            var trimmedFql = fql;
            var getFQLArrayDataKey = string.Empty;
            // Only a prefix at position zero counts; the same text later in the formula leaves
            // hasGetFQLArray false, and the whole formula is wrapped.
            var getFQLArrayStatus = fql.IndexOf(chartPlotModePrefix);
            var hasGetFQLArray = false;

            // Check for settings key (GET_FQL_ARRAY(@SHOW_REF_LINES) etc)
            if (getFQLArrayStatus == 0)
            {
                hasGetFQLArray = true;
                var comma = fql.IndexOf(",");
                // When there is no comma (IndexOf gives -1) or the comma is the last character,
                // the prefix stays in trimmedFql and the key stays empty.
                if (comma > 0 && comma != fql.Length - 1)
                {
                    getFQLArrayDataKey = fql.Substring(chartPlotModePrefix.Length, comma - chartPlotModePrefix.Length);
                    trimmedFql = fql.Substring(comma + 1);
                }
            }

            // prefix check
            var prefix = 0;
            // Tracks parenthesis depth from left to right and deletes each closing parenthesis
            // that would take the depth below zero. This removes the one that closed the stripped
            // GET_FQL_ARRAY_UQ( prefix.
            for (int i = 0; i < trimmedFql.Length; i++)
            {
                if (trimmedFql[i] == '(')
                {
                    prefix++;
                }
                else if (trimmedFql[i] == ')')
                {
                    prefix--;
                    if (prefix < 0)
                    {
                        trimmedFql = trimmedFql.Remove(i, 1);
                    }
                }
            }

            // replace known variable placeholders
            var valueReplacerTree = new TernarySearchTree<string>(false);
            // The colon-led placeholder lists map to empty text and the bare list maps to two
            // commas; the tree is passed to FqlUtils.ReplaceValues below.
            valueReplacerTree.Insert(":varSD,varED,varFRQ,", string.Empty);
            valueReplacerTree.Insert(":varSD,varED,varFRQ", string.Empty);
            valueReplacerTree.Insert("varSD,varED,varFRQ", ",,");

            // One trailing semicolon is removed here because both rebuilt forms append their own.
            if (trimmedFql[trimmedFql.Length - 1] == ';')
            {
                trimmedFql = trimmedFql.Substring(0, trimmedFql.Length - 1);
            }

            // All whitespace is removed, so the placeholder text is matched without spaces, as in
            // :varSD,varED,varFRQ.
            trimmedFql = new string(trimmedFql.ToCharArray().Where(c => !char.IsWhiteSpace(c)).ToArray());

            trimmedFql = FqlUtils.ReplaceValues(trimmedFql, valueReplacerTree);

            // Building the new Fql using the PlotMode trasformation;
            string returnFql;
            // With a settings key, the key stays first inside GET_FQL_ARRAY_UQ( and
            // CHART_PLOT_MODE becomes its second argument; the extra closing parenthesis closes
            // the outer call.
            if (hasGetFQLArray)
            {
                returnFql =   string.Format("{0}{1},{2}({3},{4},{5},{6},{7},{8},{9})) : varSD,varED,varFRQ;",
                chartPlotModePrefix, getFQLArrayDataKey, "CHART_PLOT_MODE", trimmedFql,
                modeValue, indexValue, indexDateValue, relativeMethod, relativeTickerValue, relativeDataValue);
            }
            else
            {
                returnFql = string.Format("{0}({1},{2},{3},{4},{5},{6},{7}) : varSD,varED,varFRQ;", "CHART_PLOT_MODE", trimmedFql,
                    modeValue, indexValue, indexDateValue, relativeMethod, relativeTickerValue, relativeDataValue);
            }

            return returnFql;
        }

        /// <summary>
        /// Builds the FQL for the relative base series with the same cleanup as
        /// GetAddPlotModeTransformation. The differences: the relative ticker replaces the settings
        /// key, the mode is fixed to the absolute data mode's FQL name, the GET_FQL_ARRAY_UQ
        /// wrapper is always added, and no date or frequency suffix or semicolon follows.
        /// </summary>
        public static string GetRelativeBaseData(FormulaDescriptor fqlIn)
        {
            var transformation = fqlIn.SeriesTransformations.Transformations.FirstOrDefault(t => PlotModeTransformation.IsPlotModeTransformation(t.Name));

            if (transformation == null || string.IsNullOrEmpty(fqlIn.FqlFormula))
            {
                return string.Empty;
            }

            var fql = fqlIn.FqlFormula;

            var indexValue = transformation.ParameterMap.Params.FirstOrDefault(p => p.Value.Name == "indexValue").Value.Value;
            var indexDateValue = transformation.ParameterMap.Params.FirstOrDefault(p => p.Value.Name == "indexDate").Value.Value;
            var relativeTickerValue = transformation.ParameterMap.Params.FirstOrDefault(p => p.Value.Name == "relativeTicker").Value.Value;
            var relativeDataValue = transformation.ParameterMap.Params.FirstOrDefault(p => p.Value.Name == "relativeData").Value.Value;
            var relativeMethodValue = transformation.ParameterMap.Params.FirstOrDefault(p => p.Value.Name == "relativeMethod").Value.Value;

            var chartPlotModePrefix = "GET_FQL_ARRAY_UQ(";
            var trimmedFql = fql;
            var getFQLArrayStatus = fql.IndexOf(chartPlotModePrefix);

            // Check for settings key (GET_FQL_ARRAY(@SHOW_REF_LINES) etc)
            if (getFQLArrayStatus == 0)
            {
                var comma = fql.IndexOf(",");
                // Any settings key before the comma is discarded here, because the relative ticker
                // takes its place in the output.
                if (comma > 0 && comma != fql.Length - 1)
                {
                    trimmedFql = fql.Substring(comma + 1);
                }
            }

            // prefix check
            var prefix = 0;
            for (int i = 0; i < trimmedFql.Length; i++)
            {
                if (trimmedFql[i] == '(')
                {
                    prefix++;
                }
                else if (trimmedFql[i] == ')')
                {
                    prefix--;
                    if (prefix < 0)
                    {
                        trimmedFql = trimmedFql.Remove(i, 1);
                    }
                }
            }

            // replace known variable placeholders
            var valueReplacerTree = new TernarySearchTree<string>(false);
            valueReplacerTree.Insert(":varSD,varED,varFRQ,", string.Empty);
            valueReplacerTree.Insert(":varSD,varED,varFRQ", string.Empty);
            valueReplacerTree.Insert("varSD,varED,varFRQ", ",,");

            if (trimmedFql[trimmedFql.Length - 1] == ';')
            {
                trimmedFql = trimmedFql.Substring(0, trimmedFql.Length - 1);
            }

            trimmedFql = new string(trimmedFql.ToCharArray().Where(c => !char.IsWhiteSpace(c)).ToArray());

            trimmedFql = FqlUtils.ReplaceValues(trimmedFql, valueReplacerTree);


            // relativeTickerValue appears twice: as the outer key and again among the
            // CHART_PLOT_MODE arguments.
            var returnFql =   string.Format("{0}{1},{2}({3},{4},{5},{6},{7},{8},{9}))",
            chartPlotModePrefix,
            relativeTickerValue,
            "CHART_PLOT_MODE",
            trimmedFql,
            DataMode.ABS_MODE.GetNameForFqlVariable(),
            indexValue,
            indexDateValue,
            relativeMethodValue,
            relativeTickerValue,
            relativeDataValue
            );

            return returnFql;
        }
    }
}
