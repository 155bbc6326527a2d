using System;

using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Spreadsheet;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Spreadsheet;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Primitive handler for <c>spreadsheet.spellCheck</c>.
    /// </summary>
    public class SpellCheckPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Spell checking goes through its own service, not the spreadsheet handler used by the
        /// other commands.
        /// </summary>
        private readonly ISpellCheckService _spellCheckService;

        public string Name { get; } = "spreadsheet.spellCheck";

        /// <summary>
        /// Initializes a new instance of the <see cref="SpellCheckPrimitiveHandler"/> class.
        /// </summary>
        public SpellCheckPrimitiveHandler(ISpellCheckService spellCheckService)
        {
            _spellCheckService = spellCheckService ?? throw new ArgumentNullException(nameof(spellCheckService));
        }

        /// <summary>
        /// Invoke the primitive
        /// </summary>
        /// <returns>A <see cref="SpellCheckResult"/></returns>
        public SpellCheckResult Invoke(SpellCheckOptions options = null)
        {
            // A null options object is forwarded unchanged, leaving defaults to the service.
            return _spellCheckService.CheckSpelling(options);
        }
    }
}
