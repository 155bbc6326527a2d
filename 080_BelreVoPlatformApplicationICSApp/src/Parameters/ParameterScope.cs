namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    /// <summary>
    /// What a parameter belongs to: the whole chart, or one of its plots.
    /// </summary>
    public enum ParameterScope
    {
        Chart,
        Plot
    }
}
