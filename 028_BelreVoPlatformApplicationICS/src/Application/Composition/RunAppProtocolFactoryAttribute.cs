/*
 * Defines an import attribute that always requests the IServiceProtocolFactory exported under the
 * RunApp protocol factory contract name, so whatever member it marks receives that factory.
 */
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
	public class RunAppProtocolFactoryAttribute : ImportAttribute
	{
		public RunAppProtocolFactoryAttribute()
            : base(CompositionContracts.RunAppProtocolFactory, typeof(IServiceProtocolFactory))
        {
        }
    }
}
