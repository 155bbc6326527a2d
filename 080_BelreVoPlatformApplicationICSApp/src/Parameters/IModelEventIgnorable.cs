namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    /// <summary>
    /// A parameter that follows its chart's model events until it is told to ignore them (its view
    /// model does so when it is torn down).
    /// </summary>
    public interface IModelEventIgnorable
    {
        /// <summary>
        /// Is the parameter currently ignoring model events?
        /// </summary>
        bool IsIgnoringModel { get; }

        /// <summary>
        /// After this method is called all model events are ignored.
        /// </summary>
        void IgnoreModel();
    }
}
