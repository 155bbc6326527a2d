/*
 * Resolves the data class for a drawing tool by reading a class name from its
 * DrawingDataClassAttribute and loading the type of that name under the Model namespace.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Model.SystemWidePreferences;
using System;

namespace BelreVo.Platform.Application.ICS.Model.Drawings {
    public static class DrawingToolsHelpers {

        public static Type GetDrawingDataType(this DrawingTools t) {

            var attributes = EnumExtensionMethods.GetAttributes(t, typeof(DrawingDataClassAttribute));

            if (null != attributes && attributes.Count > 0) {
                //For now, just get the first attribute, but there shouldn't be that many
                var className = ((DrawingDataClassAttribute)attributes[0]).ClassName;

                // Passing true makes Type.GetType throw rather than return null when the name does
                // not resolve; for example, a class name Foo is looked up as
                // BelreVo.Platform.Application.ICS.Model.Foo.
                return Type.GetType(string.Format("BelreVo.Platform.Application.ICS.Model.{0}", className), true);
            }

            // Reached when the enum value carries no DrawingDataClassAttribute.
            throw new InvalidOperationException(string.Format("Error getting Drawing Data Class for {0}.",
                t.GetDisplayDescription()));
        }
    }
}
