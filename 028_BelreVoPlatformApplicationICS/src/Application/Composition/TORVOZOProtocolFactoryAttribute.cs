/*
 * Defines an import attribute for an IServiceProtocolFactory whose contract name depends on a
 * registry flag. When Torvozo connections are allowed, it imports the Torvozo factory contract;
 * otherwise it imports the RunApp factory contract.
 */
using BelreVo.Platform.Application.ICS.Core.Registry;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.Service;
using System;
using System.ComponentModel.Composition;

namespace BelreVo.Platform.Application.ICS.Application.Composition
{
	[AttributeUsage(
		AttributeTargets.Field |
		AttributeTargets.Property |
		AttributeTargets.Parameter,
		AllowMultiple = false,
		Inherited = false)]
	public class TORVOZOProtocolFactoryAttribute : ImportAttribute
	{
        /// <summary>
        /// Runs each time an attribute instance is constructed, so the chosen contract follows the
        /// registry flag at that moment.
        /// </summary>
        private static string GetContractName()
        {
            return RegistryAccessor.Instance.IsTorvozoConnectionAllowed
                       ? CompositionContracts.TorvozoProtocolFactory
                       : CompositionContracts.RunAppProtocolFactory;
        }

		public TORVOZOProtocolFactoryAttribute()
            : base(GetContractName(), typeof(IServiceProtocolFactory))
        {
        }
    }
}
