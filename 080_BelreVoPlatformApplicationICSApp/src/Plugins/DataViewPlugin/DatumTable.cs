/*
 * A DataTable whose columns hold BaseDatumViewModel cells and whose schema changes are announced
 * through TableChangedEvent: column added, column retitled, column deleted, table cleared, or
 * sorted column deleted. Between BeginLoadData and EndLoadData these notifications are queued,
 * then replayed in their original order, so listeners see a batch only after the data is loaded.
 * Columns are addressed by name throughout. Clear, BeginLoadData and EndLoadData hide the base
 * methods, so they take effect only when called through a DatumTable reference.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General.DataViewPlugin;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.DataViewPlugin
{
#pragma warning disable SA1402 // File may only contain a single class
    internal class DatumTable : DataTable
    {
#pragma warning restore SA1402 // File may only contain a single class
        public class DatumTableEventArgs : EventArgs
        {
            public DatumTableEventArgs()
            {
            }
        }

        public class SortedColumnDeletedEventArgs : DatumTableEventArgs
        {
            public SortedColumnDeletedEventArgs() : base()
            {
            }
        }

        public class ColumnChangedEventArgs : DatumTableEventArgs
        {
            public string ColumnName { get; private set; }
            public string ColumnTitle { get; private set; }

            public ColumnChangedEventArgs(string columnName, string columnTitle)
                : base()
            {
                this.ColumnName = columnName;
                this.ColumnTitle = columnTitle;
            }
        }

        public class ColumnDeletedEventArgs : DatumTableEventArgs
        {
            public string ColumnName { get; private set; }

            public ColumnDeletedEventArgs(string deletedName)
                : base()
            {
                this.ColumnName = deletedName;
            }
        }

        public class ColumnAddedEventArgs : DatumTableEventArgs
        {
            public DataColumn ColumnAdded { get; private set; }
            public string ColumnTitle { get; private set; }
            public DataViewColumnSortValue SortVal { get; private set; }

            public ColumnAddedEventArgs(DataColumn added, string columnTitle, DataViewColumnSortValue sortVal)
                : base()
            {
                this.ColumnAdded = added;
                this.SortVal = sortVal;
                this.ColumnTitle = columnTitle;
            }
        }

        public class TableClearedEventArgs : DatumTableEventArgs
        {
            public TableClearedEventArgs() : base() { }
        }

        /// <summary>
        /// Notifications raised while loading, replayed by EndLoadData in the order they were
        /// raised.
        /// </summary>
        private readonly IList<DatumTableEventArgs> _delayedNoficiations = new List<DatumTableEventArgs>();
        private bool _notificationsPaused;

        /// <summary>
        /// Receives every schema change, either at once or during EndLoadData's replay.
        /// </summary>
        public EventHandler<DatumTableEventArgs> TableChangedEvent;

        public DatumTable()
            : base()
        {
        }

        /// <summary>
        /// Returns the index of the first row whose cell in the named column holds a value. Returns
        /// -1 when the column is missing, the table is empty, or every cell is DBNull.
        /// </summary>
        public int FindFirstNonNullIndex(string columnTitle)
        {
            if (!this.Columns.Contains(columnTitle))
                return -1;

            for (int i = 0; i < this.Rows.Count; ++i)
            {
                if (this.Rows[i][columnTitle].GetType() != typeof(DBNull))
                    return i;
            }
            return -1;
        }

        public new void BeginLoadData()
        {
            base.BeginLoadData();
            this._notificationsPaused = true;
        }

        /// <summary>
        /// Clears the paused flag before replaying, so any event a handler raises during the replay
        /// goes straight out instead of into the list being iterated.
        /// </summary>
        public new void EndLoadData()
        {
            base.EndLoadData();
            this._notificationsPaused = false;
            foreach (DatumTableEventArgs args in this._delayedNoficiations)
            {
                this.RaiseTableChangedEvent(args);
            }
            this._delayedNoficiations.Clear();
        }

        /// <summary>
        /// Appends blank rows or removes rows from the end until the count matches; rows that stay
        /// keep their contents.
        /// </summary>
        public void SetRowCount(int desiredRowCount)
        {
            while (this.Rows.Count < desiredRowCount)
                this.Rows.Add(this.NewRow());

            while (this.Rows.Count > desiredRowCount)
                this.Rows.RemoveAt(this.Rows.Count - 1);
        }

        /// <summary>
        /// Keeps every row and column but sets each cell to DBNull.
        /// </summary>
        public void NullOutAllCells()
        {
            foreach (DataRow row in this.Rows)
            {
                for (int i = 0; i < this.Columns.Count; ++i)
                {
                    row[i] = DBNull.Value;
                }
            }
        }

        /// <summary>
        /// Removes the rows and then the columns themselves, unlike base Clear, which keeps the
        /// schema, and announces this with TableClearedEventArgs.
        /// </summary>
        public new void Clear()
        {
            base.Clear();
            this.Columns.Clear();
            this.RaiseTableChangedEvent(new TableClearedEventArgs());
        }

        /// <summary>
        /// A new name creates a BaseDatumViewModel column and raises ColumnAdded with its title and
        /// sort value. An existing name raises only ColumnChanged with the new title, and the sort
        /// value is ignored.
        /// </summary>
        public void AddOrChangeColumn(string columnName, string columnTitle, DataViewColumnSortValue sortValue)
        {
            Contract.Requires(columnName != null);
            Contract.Requires(columnTitle != null);
            Contract.Requires(sortValue != null);

            if (!this.Columns.Contains(columnName))
            {
                DataColumn col = new DataColumn(columnName, typeof(BaseDatumViewModel));
                this.Columns.Add(col);
                this.RaiseTableChangedEvent(new ColumnAddedEventArgs(col, columnTitle, sortValue));
            }
            else
            {
                this.RaiseTableChangedEvent(new ColumnChangedEventArgs(columnName, columnTitle));
            }
        }

        /// <summary>
        /// Unknown names are ignored. A column that the default view sorts on first is not removed;
        /// SortedColumnDeletedEventArgs is raised instead, leaving the rebuild to the listener.
        /// Example: with Sort set to "[Close] DESC", deleting Close matches the "[Close]" prefix.
        /// </summary>
        public void DeleteColumn(string columnName)
        {
            if (!this.Columns.Contains(columnName))
                return;

            if (this.DefaultView.Sort.StartsWith("[" + columnName + "]"))
            {
                RaiseTableChangedEvent(new SortedColumnDeletedEventArgs());
                return;

            }

            this.Columns.Remove(columnName);
            this.RaiseTableChangedEvent(new ColumnDeletedEventArgs(columnName));
        }

        /// <summary>
        /// Queues the event while loading; otherwise sends it at once if anyone is listening.
        /// </summary>
        private void RaiseTableChangedEvent(DatumTableEventArgs args)
        {
            Contract.Requires(args != null);
            if (this._notificationsPaused)
            {
                this._delayedNoficiations.Add(args);
            }
            else
            {
                if (this.TableChangedEvent != null)
                    this.TableChangedEvent(this, args);
            }
        }
    }
}
