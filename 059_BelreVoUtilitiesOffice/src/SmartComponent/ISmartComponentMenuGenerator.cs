/*
 * Builds, for one Shape, a dictionary mapping string keys to lists of MenuInfo.
 */
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.SmartComponent
{
    public interface ISmartComponentMenuGenerator
    {
        Dictionary<string, List<MenuInfo>> GetMenuForShape(Shape shape);
    }
}
