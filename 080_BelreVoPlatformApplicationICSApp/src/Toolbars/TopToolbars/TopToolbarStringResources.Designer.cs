namespace BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars
{
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public class TopToolbarStringResources
    {
        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal TopToolbarStringResources()
        {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars.TopToolbarStringResources", typeof(TopToolbarStringResources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Globalization.CultureInfo Culture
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

        public static string ActiveChart
        {
            get
            {
                return ResourceManager.GetString("ActiveChart", resourceCulture);
            }
        }

        public static string AddSeries
        {
            get
            {
                return ResourceManager.GetString("AddSeries", resourceCulture);
            }
        }

        public static string Batch
        {
            get
            {
                return ResourceManager.GetString("Batch", resourceCulture);
            }
        }

        public static string Bitmap
        {
            get
            {
                return ResourceManager.GetString("Bitmap", resourceCulture);
            }
        }

        public static string ChangeDates
        {
            get
            {
                return ResourceManager.GetString("ChangeDates", resourceCulture);
            }
        }

        public static string ChangeStyleset
        {
            get
            {
                return ResourceManager.GetString("ChangeStyleset", resourceCulture);
            }
        }

        public static string ChartOptions
        {
            get
            {
                return ResourceManager.GetString("ChartOptions", resourceCulture);
            }
        }

        public static string CopyAs
        {
            get
            {
                return ResourceManager.GetString("CopyAs", resourceCulture);
            }
        }

        public static string EnterBond2
        {
            get
            {
                return ResourceManager.GetString("EnterBond2", resourceCulture);
            }
        }

        public static string ExportFdsCodes
        {
            get
            {
                return ResourceManager.GetString("ExportFdsCodes", resourceCulture);
            }
        }

        public static string ExportFqlCodes
        {
            get
            {
                return ResourceManager.GetString("ExportFqlCodes", resourceCulture);
            }
        }

        public static string ExportRawData
        {
            get
            {
                return ResourceManager.GetString("ExportRawData", resourceCulture);
            }
        }

        public static string ExportToOtherFileType
        {
            get
            {
                return ResourceManager.GetString("ExportToOtherFileType", resourceCulture);
            }
        }

        public static string GenericChart
        {
            get
            {
                return ResourceManager.GetString("GenericChart", resourceCulture);
            }
        }

        public static string Help
        {
            get
            {
                return ResourceManager.GetString("Help", resourceCulture);
            }
        }

        public static string ManageCharts
        {
            get
            {
                return ResourceManager.GetString("ManageCharts", resourceCulture);
            }
        }

        public static string Metafile
        {
            get
            {
                return ResourceManager.GetString("Metafile", resourceCulture);
            }
        }

        public static string New
        {
            get
            {
                return ResourceManager.GetString("New", resourceCulture);
            }
        }

        public static string PriceChart
        {
            get
            {
                return ResourceManager.GetString("PriceChart", resourceCulture);
            }
        }

        public static string QuickActions
        {
            get
            {
                return ResourceManager.GetString("QuickActions", resourceCulture);
            }
        }

        public static string Refresh
        {
            get
            {
                return ResourceManager.GetString("Refresh", resourceCulture);
            }
        }

        public static string SaveAs
        {
            get
            {
                return ResourceManager.GetString("SaveAs", resourceCulture);
            }
        }

        public static string SeparateWorksheets
        {
            get
            {
                return ResourceManager.GetString("SeparateWorksheets", resourceCulture);
            }
        }

        public static string Series
        {
            get
            {
                return ResourceManager.GetString("Series", resourceCulture);
            }
        }

        public static string SeriesLookup
        {
            get
            {
                return ResourceManager.GetString("SeriesLookup", resourceCulture);
            }
        }

        public static string Settings
        {
            get
            {
                return ResourceManager.GetString("Settings", resourceCulture);
            }
        }

        public static string SingleWorksheet
        {
            get
            {
                return ResourceManager.GetString("SingleWorksheet", resourceCulture);
            }
        }

        public static string SpreadChart
        {
            get
            {
                return ResourceManager.GetString("SpreadChart", resourceCulture);
            }
        }
    }
}
