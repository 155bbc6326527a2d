using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using EvtaTra.Utilities;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BrataRex
{
    /// <summary>
    /// Model that holds various data we want to persist for a DataGride.
    /// It includes the serializer version number and the DataGrid's saved state.
    /// Note that the properties are both private and public. This is by design.
    /// If we want this class to be forward and backward compatible, we must control
    /// the types that the properties are as various versions of Newtonsoft.Json library
    /// can parse different types differently. This choice has been made for convenience
    /// of only persisting the things we want.
    /// </summary>
    [Serializable]
    [JsonObject(MemberSerialization.OptIn)]
    internal class SerializableDataGridModel
    {
        public const int CodeVersion = 1;
        public const string VersionJsonPropertyName = nameof(Version);

        [JsonProperty] public int Version { get; private set; }
        [JsonProperty] public List<double> SavedColumnWidths { get; private set; }

        public SerializableDataGridModel()
        {
        }

        /// <summary>
        /// Stores each column's Width.Value; restore treats those numbers as star weights.
        /// </summary>
        public SerializableDataGridModel(DataGrid dataGrid)
        {
            Version = CodeVersion;
            SavedColumnWidths = new List<double>(dataGrid.Columns.Select(column => column.Width.Value));
        }

        /// <summary>
        /// Restores any saved state to the passed-in grid.
        /// </summary>
        /// <param name="dataGrid"></param>
        public void RestoreSavedStateToGrid(DataGrid dataGrid)
        {
            RestoreRelativeColumnWidths(dataGrid);
        }

        #region private methods

        /// <summary>
        /// Widths are restored as star sizes, so they act as proportions of the grid width rather
        /// than pixels. Example: 100 and 200 give one-third and two-thirds.
        /// </summary>
        private void RestoreRelativeColumnWidths(DataGrid dataGrid)
        {
            // Saved widths map to columns by index, so a changed column count makes the save
            // unusable and it is ignored.
            if (AreSavedColumnWidthsValid(dataGrid))
            {
                for (var i = 0; i < dataGrid.Columns.Count; i++)
                {
                    var savedWidth = SavedColumnWidths[i];
                    dataGrid.Columns[i].Width = new DataGridLength(savedWidth, DataGridLengthUnitType.Star);
                }
            }
        }

        /// <summary>
        /// Only the count is checked, not the order or the meaning of the columns.
        /// </summary>
        private bool AreSavedColumnWidthsValid(DataGrid dataGrid)
        {
            if (SavedColumnWidths.Count != dataGrid.Columns.Count)
            {
                Logger.LogDebug("The number of saved columns is not equal to the number of columns in the DataGrid");
                return false;
            }       

            return true;
        }

        #endregion
    }
}
