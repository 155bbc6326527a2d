/*
 * Base for every service request: a function name plus optional encoded and raw argument
 * dictionaries. It is executable unless a subclass overrides IsExecutable.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Service
{
	public abstract class IcsServiceRequest
	{
		public abstract string Function { get; }

		public virtual IDictionary<string, string> Arguments { get; protected set; }

		public virtual IDictionary<string, string> RawArguments { get; protected set; }

		public virtual bool IsExecutable()
		{
			return true;
		}
	}
}
