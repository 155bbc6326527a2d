/*
 * Marker attribute an assembly may carry at most once; it holds no data.
 */
using System;

namespace BelreVo.Platform.Presentation.Theming
{
    [AttributeUsage(AttributeTargets.Assembly, AllowMultiple = false)]
    public class ThemeableAttribute : Attribute
    {
        public ThemeableAttribute()
        {
        }
    }
}
