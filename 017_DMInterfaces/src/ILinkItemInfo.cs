namespace DMInterfaces
{
    /// <summary>
    /// Defines an interface for data associated with Link Items referenced from DataMiner (DM) apps. 
    /// </summary>
    public interface ILinkItemInfo
    {
        /// <summary>
        /// Will return whether a Link Item has links based on whether the count of comments returned is greater then 0.
        /// </summary>
        bool HasLinks { get; }

        /// <summary>
        /// Will return whether a Link Item has context links based on whether any of the comments returned are context.
        /// </summary>
        bool HasContextLinks { get; }

        /// <summary>
        /// Will return whether a Link Item has any comments that are not context links based on whether any of the comments returned are context.
        /// </summary>
        bool HasContextComments { get; }
    }
}
