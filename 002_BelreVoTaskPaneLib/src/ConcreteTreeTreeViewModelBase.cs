namespace BelreVo.TaskPane.Lib
{
	/// <summary>
	/// This is the base class for nodes in the concrete symbol tree
	/// </summary>
	public class ConcreteTreeTreeViewModelBase : TreeViewViewModelBase
	{
		/// <summary>
		/// Prefix for usage event names, e.g. "ConcreteTreeExpandOne".
		/// </summary>
		protected override string UsageLogPrefix { get { return "ConcreteTree"; } }

		/// <summary>
		/// Root nodes start expanded with no parent and no shared expand setting.
		/// </summary>
		public ConcreteTreeTreeViewModelBase() : base(true) { }
	}
}
