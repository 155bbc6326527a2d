/*
 * Four search order settings: column-wise and row-wise, each with an Always variant.
 */
namespace BelreVo.TaskPane.Panes.Troubleshooting
{
	public enum SidebarSearchOrderSettings
	{
		ColumnWise,
		RowWise,
		AlwaysColumnWise,
		AlwaysRowWise
	}
}
