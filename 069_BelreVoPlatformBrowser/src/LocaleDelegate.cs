/*
 * Supplies the current locale as a string through GetLocale.
 */
namespace BelreVo.Platform.Browser
{
    public interface LocaleDelegate
    {
        string GetLocale();
    }
}
