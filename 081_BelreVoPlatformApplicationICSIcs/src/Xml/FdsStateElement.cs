/*
 * Has no members, so an FDSState element carries no mapped data.
 */
namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	public class FdsStateElement
	{
	}
}
