/*
 * Checks spelling as set by the options and returns a SpellCheckResult.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Models.Spreadsheet;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Spreadsheet
{
    public interface ISpellCheckService
    {
        SpellCheckResult CheckSpelling(SpellCheckOptions options);
    }
}
