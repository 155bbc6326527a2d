namespace BelreVo.LEO.CoiHook.CydaDex
{
using System;
using System.Collections.Generic;
using System.Linq;
using OfficePreferences = BelreVo.Utilities.Office.OfficePreferences;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using Newtonsoft.Json.Linq;

/// <summary>
/// Helper functions specific to CYDADEX on the addin side.
/// </summary>
public static class CydaDexUtilities
{
    private const string CustomNaKvpKey = "CustomNA";

    // this function checks if an index has a valid set of additional options in the input options axis arrays
    private static bool InputOptionIsValid(int index, Dictionary<int, CydaDexOptions> options)
    {
        // A missing index and an index whose entry has no additional options are treated the same,
        // so both fall back to the table-wide or user NA value.
        return options != null && options.ContainsKey(index) && options[index].HasAdditionalOptions;
    }

    /// <summary>
    /// The method figures out the index for the input options axes array depending on whether the data items are read going down an index or across.
    /// </summary>
    /// <param name="dataItemsAxis">The axis (X/Y) for data items</param>
    /// <param name="optionsAxis">The axis (X/Y) for options</param>
    /// <param name="rowIndex">The row index, base 0</param>
    /// <param name="columnIndex">The column index, base 0</param>
    /// <returns>The appropriate index to use for looking up input options specific to a data item at that point in the table.</returns>
    public static int DetermineNaIndex(TableAxis dataItemsAxis, TableAxis optionsAxis, int rowIndex,
        int columnIndex)
    {
        // When data items and options run along the same axis, the index comes from the axis the
        // data items run along; e.g. both on Y at cell (3,5) gives 3. When the axes differ, the
        // other coordinate is used, so the same cell gives 5.
        if (dataItemsAxis == optionsAxis)
        {
            return dataItemsAxis == TableAxis.Y ? rowIndex : columnIndex;
        }

        return dataItemsAxis == TableAxis.Y ? columnIndex : rowIndex;
    }

    /// <summary>
    /// Takes an object[,] from datahub and converts all occurrences of DataHub "NA" NaN-ish data points to the value supplied by user
    /// setting
    /// <para />
    /// In v2 or CYDADEX calls, there are input options and a table option value that specify a custom NA value to use.
    /// </summary>
    /// <param name="outputData">The output data in a double[,] or object[,] containing values from datahub.exe that will go to Excel</param>
    /// <param name="userSettingNaValue">The user specified NA value to use, if one is not provided in the options.</param>
    /// <param name="table">A formula object containing information about custom NA values, if any.</param>
    public static void TransformDataHubNaToExcelNa(object[,] outputData, string userSettingNaValue, IProcessedTable table)
    {
        // Read once before the loop because the table-level value is the same for every cell; only
        // the per-index input option varies.
        string tableCustomNA = null;
        if (table.TableOptions != null && table.TableOptions.HasAdditionalOptions
                                       && table.TableOptions.AdditionalOptions.ContainsKey(CustomNaKvpKey))
        {
            table.TableOptions.AdditionalOptions.TryGetValue(CustomNaKvpKey, out tableCustomNA);
        }

        for (var i = 0; i < outputData.GetLength(0); i++)
        {
            for (var j = 0; j < outputData.GetLength(1); j++)
            {
                if (IsNa(outputData[i, j]))
                {
                    string inputOptionCustomNA = null;
                    var index = DetermineNaIndex(table.DataItemsAxis, table.OptionsAxis, i, j);
                    if (InputOptionIsValid(index, table.InputOptions))
                    {
                        table.InputOptions[index].AdditionalOptions.TryGetValue(CustomNaKvpKey, out inputOptionCustomNA);
                    }

                    // Precedence is input option, then table option, then user setting. A null
                    // user setting leaves the cell null, which Excel shows as empty.
                    outputData[i, j] = inputOptionCustomNA ?? tableCustomNA ?? userSettingNaValue;
                }
            }
        }
    }

    /// <summary>
    /// Determines if an input value from DataHub is a valid NA value.
    /// </summary>
    /// <param name="v">A value from DataHub</param>
    /// <returns>True if it meets criteria, false if not.</returns>
    private static bool IsNa(object v)
    {
        return IsDataHubNa(v) || IsCsharpNanString(v);
    }

    /// <summary>
    /// Checks if a value is the literal string "NaN"
    /// </summary>
    /// <param name="v">Anything</param>
    /// <returns>True if it is exactly the string "NaN"</returns>
    private static bool IsCsharpNanString(object v)
    {
        // The "as" cast makes a non-string value compare as null, so boxed doubles, including
        // double.NaN, never match here.
        return v as string == "NaN";
    }

    /// <summary>
    /// Maps the user's NA display preference to the value written into cells. A null result means
    /// an empty cell.
    /// </summary>
    public static string GetCydaDexNaForExcel()
    {
        switch (OfficePreferences.FdsFormulaSettings.NaTypeText)
        {
            case OfficePreferences.NaTypeEnum.PoundNA:
                return "#N/A";
            case OfficePreferences.NaTypeEnum.Zero:
                return "0";
            case OfficePreferences.NaTypeEnum.Blank:
                return null;
            default:
                return null; // by default, excel stores null as empty so we don't even have to explicitly say N/A a second way
        }
    }

    /// <summary>
    /// Within DataHub dlls, these are the correct values to look for to convert to CYDADEX display preferences.
    /// </summary>
    /// <param name="v">And Object.</param>
    /// <returns>True if it meets the criteria, False if not.</returns>
    public static bool IsDataHubNa(object v)
    {
        // Equals on a boxed value also checks the runtime type, so each marker is listed once per
        // type it can arrive as. A double -1e22 does not match the float -1e22f, and int.MinValue
        // only matches a boxed int.
        return v != null &&
               (
                   v.Equals(-1e22) || // double
                   v.Equals("@NA") || // object, string
                   v.Equals(int.MinValue) || // Object, double
                   v.Equals(-1e22f) // Object, float
               );
    }

    /// <summary>
    /// Validate whether an error should be thrown for the given error id
    /// This function will check the Debug_Exception variable in configuration
    /// and then check if any of the error ids are specified in the string
    /// </summary>
    /// <param name="id">The id for the error that might be thrown.</param>
    public static void TestException(string id)
    {
        var ids = Settings.DebugExceptions;
        if (string.IsNullOrEmpty(ids))
            return;
        // Ids are comma separated and trimmed, and they match case-insensitively. For example, "
        // a1, B2" throws for id "b2".
        if (ids.Split(',').Select(s => s.Trim()).Contains(id, StringComparer.OrdinalIgnoreCase))
            throw new Exception("Test error " + id);
    }

    public static bool TryParseStandardDataHubResponse(string responseBody, out string dataMember)
    {
        JObject rbJson;
        try
        {
            rbJson = JObject.Parse(responseBody);
            // A present "data" member wins even when "errors" is also present.
            dataMember = rbJson["data"]?.ToString();
            if (dataMember != null)
            {
                return true;
            }

            // A reply with neither "data" nor "errors" is reported as unparsed rather than as an
            // error.
            if (rbJson["errors"] == null)
            {
                return false;
            }
        }
        catch (Exception)
        {
            dataMember = null;
            return false;
        }

        // This sits outside the try block so the API error exception is not swallowed by the catch
        // that handles malformed JSON.
        throw new Exception("API errors: " + ApiFailureMessage(rbJson["errors"]));
    }

    private static string ApiFailureMessage(JToken arrayOfErrorObjects)
    {
        try
        {
            if (arrayOfErrorObjects is null)
            {
                return string.Empty;
            }

            // A non-array "errors" token fails the cast, and the catch returns a generic message
            // instead of throwing.
            var errors = (JArray)arrayOfErrorObjects;
            var message = string.Empty;
            foreach (var error in errors)
            {
                // Missing fields on an error object format as empty text, and each entry ends with
                // "; ".
                message += $"{error["code"]}: {error["title"]} ({error["id"]}); ";
            }

            return message;
        }
        catch (Exception)
        {
            return "Unable to parse API error response";
        }
    }
}
}
