/*
 * Exports a WelleDorUnicode through MEF under its own type, creating a new instance each time the
 * property is read.
 */
using System.ComponentModel.Composition;
using BelreVo.Platform.WelleDor;

namespace BelreVo.Platform.Application.ICS.Application.Composition
{
	[PartCreationPolicy(CreationPolicy.Shared)]
	class ThirdPartyExports
	{
		[Export(typeof(WelleDorUnicode))]
		public WelleDorUnicode ALVATECChart
		{
			get { return new WelleDorUnicode(); }
		}
	}
}
