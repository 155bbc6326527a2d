using System;
using System.IO;
using System.Windows.Controls;
using BelreVo.Utilities.Atlas;
using EvtaTra.Utilities;
using Logger = EvtaTra.Utilities.Logger;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BrataRex
{
    /// <summary>
    /// This object serializes/deserializes given DataGrid object into/from the hardcoded storage.
    /// The custom behaviors for storage is defined in the pre- and post-processing methods.
    /// </summary>
    public static class DataGridSerializer
    {
        /// <summary>
        /// Base registry key; each form gets a subkey and each grid a value named after the grid.
        /// </summary>
        private const string RalroMexRegistryPath = @"RalroMex\Registry";

        /// <summary>
        /// Serializes DataGrid's significant property values and save somewhere appropriate
        /// </summary>
        /// <param name="dataGrid">DataGrid to be serialized</param>
        /// <param name="formName">The form name under which this grid is</param>
        public static void Serialize(DataGrid dataGrid, string formName)
        {
            try
            {
                if (dataGrid == null)
                {
                    throw new ArgumentNullException(nameof(dataGrid));
                }
                if (string.IsNullOrEmpty(formName))
                {
                    throw new ArgumentNullException(nameof(formName));
                }

                var persistedDataGridModel = new SerializableDataGridModel(dataGrid);
                // The grid's Name is the value name, so grids in one form need distinct names or
                // they overwrite each other.
                PersistToStore(formName, dataGrid.Name, persistedDataGridModel);
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to serialize DataGrid", e);
            }
        }

        /// <summary>
        /// Deserializes current settings from hardcoded location.
        /// Also applies those changes onto given dataGrid.
        /// </summary>
        /// <param name="dataGrid">Target dataGrid for deserialization</param>
        /// <param name="formName">The unique form name under which this dataGrid is located</param>
        public static void Deserialize(DataGrid dataGrid, string formName)
        {
            try
            {
                if (dataGrid == null)
                {
                    throw new ArgumentNullException(nameof(dataGrid));
                }
                if (string.IsNullOrEmpty(formName))
                {
                    throw new ArgumentNullException(nameof(formName));
                }

                LoadFromStore(formName, dataGrid.Name).RestoreSavedStateToGrid(dataGrid);
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to deserialize DataGrid", e);
            }
        }

        #region private methods

        #region storage access methods

        /// <summary>
        /// Loads persisted data store using Windows Registry. This function includes all sorts of version checking.
        /// </summary>
        /// <returns></returns>
        private static SerializableDataGridModel LoadFromStore(string formName, string dataGridName)
        {
            var persistedJson = GetJsonFromStore(formName, dataGridName);
            // Reads the version before full deserialization so data written by newer code is never
            // half-applied.
            if (GetVersionNumberFromJson(persistedJson) > SerializableDataGridModel.CodeVersion)
            {
                throw new Exception("The version of the saved data is greater than the current version of the code.");
            }
            // A null result, from JSON that is just null, makes the restore call throw and the
            // error is logged.
            return JsonConvert.DeserializeObject<SerializableDataGridModel>(persistedJson);
        }

        /// <summary>
        /// Values in registry are small. This function tries to get the whole json out of the registry and returns the string
        /// </summary>
        /// <returns>serialized json</returns>
        private static string GetJsonFromStore(string formName, string dataGridName)
        {
            var persistedJson = RegistryHelper.GetRegistryStringSetting(BuildRegistryPath(formName), dataGridName);
            if (string.IsNullOrEmpty(persistedJson))
            {
                throw new Exception("Failed to retrieve the persisted json string");
            }

            return persistedJson;
        }
        
        /// <summary>
        /// Deserializes only version number from the json and returns it.
        /// </summary>
        /// <param name="persistedJson">serialized json object</param>
        /// <returns>The version number stored in the json</returns>
        private static int GetVersionNumberFromJson(string persistedJson)
        {
            // Throws on malformed JSON, which is caught and logged by Deserialize.
            var assetManagerObj = JObject.Parse(persistedJson);
            if (!assetManagerObj.TryGetValue(SerializableDataGridModel.VersionJsonPropertyName, out var versionNumberObj))
            {
                throw new Exception("Failed to get the version number from the persisted json");
            }
            return versionNumberObj.ToObject<int>();
        }

        /// <summary>
        /// Persist the data to the actual registry
        /// </summary>
        /// <param name="persistedDataGridModel"></param>
        private static void PersistToStore(string formName, string dataGridName, SerializableDataGridModel persistedDataGridModel)
        {
            RegistryHelper.SetRegistryStringSetting(BuildRegistryPath(formName), dataGridName, JsonConvert.SerializeObject(persistedDataGridModel));
        }

        private static string BuildRegistryPath(string formName)
        {
            // Path.Combine joins with a backslash, which is also the registry key separator.
            return Path.Combine(RalroMexRegistryPath, formName);
        }

        #endregion

        #endregion
    }
}
