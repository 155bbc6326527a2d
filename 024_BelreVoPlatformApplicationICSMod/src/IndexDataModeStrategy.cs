/*
 * Picks the draw style for index-mode data through one shared instance. Unlike the absolute
 * strategy, it does not consult the manager's fallback flag.
 */
using System.Diagnostics.Contracts;
using BelreVo.Interop.WelleDor;

namespace BelreVo.Platform.Application.ICS.Model
{
    public sealed class IndexDataModeStrategy : IDataModeStrategy
    {
        private static readonly IndexDataModeStrategy InternalInstance = new IndexDataModeStrategy();

        private IndexDataModeStrategy()
        {
        }

        public static IndexDataModeStrategy Instance => InternalInstance;

        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            return "Index Data Mode Strategy";
        }

        public IcsDrawStyle GetDrawStyle(IDrawStyleManager manager)
        {
            if (manager.SerializationMode)
            {
                return manager.SelectedAbsoluteDrawStyle;
            }

            // A selected index style whose category needs more than one Y dimension is always
            // replaced below; for example, YDimensions 2 yields a new FC_DRAW_LINE style.
            if (manager.SelectedIndexDrawStyle.DrawStyleCategory.YDimensions == 1)
            {
                return manager.SelectedIndexDrawStyle;
            }

            return new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_LINE);
        }
    }
}
