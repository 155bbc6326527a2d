namespace BelreVo.Platform.Application.ICS.General
{
    //to change with zoomTool, add this to bundle.xml
    //<EventListener Event="ZoomUpdate" Method=" '#root.OnZoom' + 'ZoomTool'  " />
    public enum ZoomType
    {
        /// <summary>
        /// ZoomPlot comes first and is therefore the default value.
        /// </summary>
        ZoomPlot,
        ZoomTool
    }
}
