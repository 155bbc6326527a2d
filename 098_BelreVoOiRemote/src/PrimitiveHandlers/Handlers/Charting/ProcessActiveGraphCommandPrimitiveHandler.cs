/*
 * Checks an ActiveGraph command request and hands it to a shim, under the primitive name
 * charting.processActiveGraphCommand. Invoke checks in order that options exist, that Command and
 * Action are non-empty, and that Command is the one supported value. Each failure raises a
 * primitives invalid-argument error before the shim is touched, and the shim's string result is
 * returned unchanged.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.OiRemote.Shims.Models;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Charting
{
    public class ProcessActiveGraphCommandPrimitiveHandler : IPrimitiveHandler
    {
        private readonly IActiveGraphCommandShim _commandShim;
        
        public string Name
        {
            get { return "charting.processActiveGraphCommand"; }
        }

        public ProcessActiveGraphCommandPrimitiveHandler(IActiveGraphCommandShim commandShim)
        {
            _commandShim = commandShim ?? throw new ArgumentNullException(nameof(commandShim));
        }
        
        public string Invoke(ActiveGraphCommandOptions options)
        {
            if (options == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(options));
            }

            if (String.IsNullOrEmpty(options.Command))
            {
                throw new InvalidArgumentPrimitiveException("Command is required.");
            }
            
            if (String.IsNullOrEmpty(options.Action))
            {
                throw new InvalidArgumentPrimitiveException("Action is required.");
            }
            
            // Only ObjectAction passes, so a command such as "Foo" with a non-empty Action still
            // fails here, after the emptiness checks.
            if (options.Command != "ObjectAction")
            {
                throw new InvalidArgumentPrimitiveException($"Unsupported ActiveGraph command: {options.Command}");
            }
            
            return _commandShim.ProcessCommand(options);
        }
    }
}
