namespace BelreVo.TaskPane.Manager.Settings
{
	/// <summary>
	/// Model for our pane order.
	/// </summary>
	public class PaneOrderModel
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="PaneOrderModel" /> class.
		/// </summary>
		public PaneOrderModel()
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PaneOrderModel" /> class.
		/// </summary>
		/// <param name="index">The index.</param>
		/// <param name="id">The unique identifier of the pane.</param>
		/// <param name="visible">Whether or not this is visible.</param>
		public PaneOrderModel(int index, string id, bool visible)
		{
			// Index gives the tab position, ID names the pane and Visible whether it is shown.
			Index = index;
			ID = id;
			Visible = visible;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PaneOrderModel" /> class.
		/// </summary>
		/// <param name="other">The other.</param>
		public PaneOrderModel(PaneOrderModel other)
		{
			// Copies field by field; a null argument throws.
			Index = other.Index;
			ID = other.ID;
			Visible = other.Visible;
		}

		/// <summary>
		/// Gets or sets the index.
		/// </summary>
		/// <value>The index.</value>
		public int Index { get; set; }

		/// <summary>
		/// Gets or sets the ID.
		/// </summary>
		/// <value>The unique identifier of the pane.</value>
		public string ID { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether this <see cref="PaneOrderModel"/> is visible.
		/// </summary>
		/// <value><c>true</c> if visible; otherwise, <c>false</c>.</value>
		public bool Visible { get; set; }
	}
}
