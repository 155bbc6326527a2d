namespace BrataRex.DynamicControlBar
{
    /// <summary>
    /// Data for one control of a DynamicControlBar: a button, an image button or a hyperlink; the
    /// bar shows each as a <see cref="DynamicControl"/>.
    /// </summary>
    public abstract class ControlDataModel
    {
    }
}
