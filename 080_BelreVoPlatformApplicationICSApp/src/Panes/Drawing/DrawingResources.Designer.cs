namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing
{
    #region Using Statements

    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Diagnostics.CodeAnalysis;
    using System.Globalization;
    using System.Resources;

    #endregion Using Statements

    /// <summary>
    /// A strongly-typed resource class for looking up localized strings of the drawing pane.
    /// </summary>
    [DebuggerNonUserCode]
    [GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    internal class DrawingResources
    {
        private static ResourceManager resourceMan;

        private static CultureInfo resourceCulture;

        [SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal DrawingResources()
        {
        }

        /// <summary>
        /// Returns the cached ResourceManager instance used by this class.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        internal static ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                {
                    resourceMan = new ResourceManager("BelreVo.Platform.Application.ICS.Application.Panes.Drawing.DrawingResources", typeof(DrawingResources).Assembly);
                }
                return resourceMan;
            }
        }

        /// <summary>
        /// Overrides the current thread's CurrentUICulture property for all resource lookups.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        internal static CultureInfo Culture
        {
            get
            {
                return resourceCulture;
            }
            set
            {
                resourceCulture = value;
            }
        }

        internal static string CrossOptArrowLabel
        {
            get
            {
                return ResourceManager.GetString("CrossOptArrowLabel", resourceCulture);
            }
        }

        internal static string CrossOptBallLabel
        {
            get
            {
                return ResourceManager.GetString("CrossOptBallLabel", resourceCulture);
            }
        }

        internal static string CrossOptLinesLabel
        {
            get
            {
                return ResourceManager.GetString("CrossOptLinesLabel", resourceCulture);
            }
        }

        internal static string CrossOptOnAxisLabelsLabel
        {
            get
            {
                return ResourceManager.GetString("CrossOptOnAxisLabelsLabel", resourceCulture);
            }
        }

        internal static string CrossOptShowTooltip
        {
            get
            {
                return ResourceManager.GetString("CrossOptShowTooltip", resourceCulture);
            }
        }

        internal static string CrossOptSnapLabel
        {
            get
            {
                return ResourceManager.GetString("CrossOptSnapLabel", resourceCulture);
            }
        }

        internal static string DrawingPaneLabel
        {
            get
            {
                return ResourceManager.GetString("DrawingPaneLabel", resourceCulture);
            }
        }

        internal static string DrawingToolOptionsFormat
        {
            get
            {
                return ResourceManager.GetString("DrawingToolOptionsFormat", resourceCulture);
            }
        }

        internal static string ExtendBaselineLabel
        {
            get
            {
                return ResourceManager.GetString("ExtendBaselineLabel", resourceCulture);
            }
        }

        internal static string GeneralCatLabel
        {
            get
            {
                return ResourceManager.GetString("GeneralCatLabel", resourceCulture);
            }
        }

        internal static string IndicatorTypeLabel
        {
            get
            {
                return ResourceManager.GetString("IndicatorTypeLabel", resourceCulture);
            }
        }

        internal static string InteractionCatLabel
        {
            get
            {
                return ResourceManager.GetString("InteractionCatLabel", resourceCulture);
            }
        }

        internal static string NotSupportedDataTypeLabel
        {
            get
            {
                return ResourceManager.GetString("NotSupportedDataTypeLabel", resourceCulture);
            }
        }

        internal static string OptionCategoriesLabel
        {
            get
            {
                return ResourceManager.GetString("OptionCategoriesLabel", resourceCulture);
            }
        }

        internal static string PerSeriesCatLabel
        {
            get
            {
                return ResourceManager.GetString("PerSeriesCatLabel", resourceCulture);
            }
        }

        internal static string SaveAsDefaultSettingsText
        {
            get
            {
                return ResourceManager.GetString("SaveAsDefaultSettingsText", resourceCulture);
            }
        }
    }
}
