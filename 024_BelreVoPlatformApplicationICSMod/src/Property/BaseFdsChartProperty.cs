namespace BelreVo.Platform.Application.ICS.Model.Property {
    /// <summary>
    /// The base fds chart property.
    /// </summary>
    public abstract class BaseFdsChartProperty : ModelObject {
        /// <summary>
        /// Gets or sets the name of the property.
        /// </summary>
        public virtual string Name { get; set; }
    }
}
