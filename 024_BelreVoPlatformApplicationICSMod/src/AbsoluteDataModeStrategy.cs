/*
 * Chooses the draw style for absolute-valued data from an IDrawStyleManager, through one shared
 * instance that the private constructor keeps unique. Outside serialization it keeps the selected
 * absolute style, unless that style needs more than one Y dimension and the manager asks for
 * single-dimension fallback.
 */
using System.Diagnostics.Contracts;
using BelreVo.Interop.WelleDor;

namespace BelreVo.Platform.Application.ICS.Model
{
    public sealed class AbsoluteDataModeStrategy : IDataModeStrategy
    {
        private static readonly AbsoluteDataModeStrategy InternalInstance = new AbsoluteDataModeStrategy();

        private AbsoluteDataModeStrategy()
        {
        }

        public static AbsoluteDataModeStrategy Instance => InternalInstance;

        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            return "Absolute Data Mode Strategy";
        }

        public IcsDrawStyle GetDrawStyle(IDrawStyleManager manager)
        {
            if (manager.SerializationMode)
            {
                return manager.SelectedAbsoluteDrawStyle;
            }

            if (manager.SelectedAbsoluteDrawStyle.DrawStyleCategory.YDimensions == 1 || !manager.FailBackToSingleDimension)
            {
                return manager.SelectedAbsoluteDrawStyle;
            }

            // Reached only with several Y dimensions and fallback on; for example, YDimensions 2
            // gives a fresh line style in place of the selection.
            return new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_LINE);
        }
    }
}
