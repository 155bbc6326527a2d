namespace BelreVo.TaskPane.Lib
{
    public enum DataNAType
    {
        /// <summary>
        /// NA is 0, so an unset field of this type reads as NA.
        /// </summary>
        NA,
        BlankCell,
        Zero,
        Custom,
        // The names the detail pane reads.
        BelreVoDataNA = NA,
        ZeroValue = Zero,
        CustomString = Custom
    }
}
