namespace BelreVo.Platform.Browser.JavascriptRegistration
{
    /// <summary>
    /// Any registry of the page's API: callers keep a registry under this type and cast it to the
    /// function, property or event registry they register with.
    /// </summary>
    public interface JsRegistryBase
    {
    }
}
