/*
 * Bundles the two active-graph shims into one object, which ExcelPrimitiveHandlersFactory takes as
 * a single argument and unpacks into its own fields.
 */
using System;
using BelreVo.OiRemote.Shims.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Factories.Spreadsheet
{
    internal class ExcelActiveGraphDependencies
    {
        public IExcelActiveGraphShim ExcelActiveGraphShim { get; }

        public IActiveGraphCommandShim ActiveGraphCommandShim { get; }

        public ExcelActiveGraphDependencies(
            IExcelActiveGraphShim insertExcelActiveGraphShim,
            IActiveGraphCommandShim activeGraphCommandShim)
        {
            // A null for either shim throws ArgumentNullException here, so the factory can read
            // both properties without its own null checks.
            ExcelActiveGraphShim = insertExcelActiveGraphShim ?? throw new ArgumentNullException(nameof(insertExcelActiveGraphShim));
            ActiveGraphCommandShim = activeGraphCommandShim ?? throw new ArgumentNullException(nameof(activeGraphCommandShim));
        }
    }
}
