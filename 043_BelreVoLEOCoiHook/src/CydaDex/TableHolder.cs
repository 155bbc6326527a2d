/*
 * Holds a table's data either as a list of STACH packages or as an Excel file path, with Type
 * saying which. CreateFromBytes writes the bytes to a new temporary file and returns a holder that
 * owns it. Dispose deletes such a file once and logs instead of throwing if deletion fails. A
 * holder built from a path with needCleanUp false leaves its file alone.
 */
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.IO;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public class TableHolder : IDisposable
    {
        public TableDataType Type;
        public List<StachPackage> Packages;
        public string ExcelFilename;
        bool _needCleanUp;
        bool _disposed;

        public TableHolder(List<StachPackage> packages)
        {
            this.Packages = packages;
            this.Type = TableDataType.StachV2Package;
        }

        public TableHolder(string excelFilename, bool needCleanUp = false)
        {
            this.ExcelFilename = excelFilename;
            this.Type = TableDataType.ExcelFile;
            _needCleanUp = needCleanUp;
        }

        public static TableHolder CreateFromBytes(Array bytes)
        {
            string tempFilename = null;
            try
            {
                tempFilename = Path.GetTempFileName();
                using (var file = File.Create(tempFilename))
                {
                    // bytes must be a byte[]; otherwise the as-cast gives null and Write throws.
                    file.Write(bytes as byte[], 0, bytes.Length);
                }
            }
            catch (UnauthorizedAccessException e)
            {
                Log.Error($"Error writing to '{tempFilename}'", e);
                throw;
            }
            return new TableHolder(tempFilename, true);
        }

        void DeleteTemporaryFile()
        {
            if (_needCleanUp)
            {
                // The flag is cleared before Delete, so later calls do nothing even if Delete
                // threw.
                _needCleanUp = false;
                File.Delete(ExcelFilename);
            }
        }

        public void Dispose()
        {
            if (!_disposed)
            {
                try
                {
                    DeleteTemporaryFile();
                }
                catch (Exception e)
                {
                    Log.Error($"Error while deleting '{ExcelFilename}'", e);
                }
                _disposed = true;
            }
        }
    }
}
