/*
 * Internal two-value mode; Normal, being zero, is the default.
 */
using Microsoft.Win32;
using log4net;

namespace BelreVo.Platform.Presentation.Typeahead
{
    internal enum ResultsFilterMode
    {
        Normal,
        Stressed
    }

}
