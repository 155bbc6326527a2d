/*
 * Provides the two concrete categories. ChartCategoryVM adds nothing to the base class.
 * SeriesCategoryVM also holds every property VM in a SelfOrganizingContainer keyed by string, and
 * it keeps that container in step by overriding DoAdd and DoRemove.
 */
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.PropertyLibrary
{
    public class ChartCategoryVM : AlvatecChartPropertyCategoryVM
    {                
        public ChartCategoryVM(ChartFdsChartPropertyCategoryProxy chartCategory)
            : base(chartCategory)
        {           
        }
    }

    public class SeriesCategoryVM : AlvatecChartPropertyCategoryVM
    {
        public SelfOrganizingContainer<string, FdsChartPropertyVM> StructuredSeriesProperties
        {
            get; 
            private set;
        }

        /// <summary>
        /// Does not call base, so it adds to the flat list itself before adding to the container.
        /// </summary>
        protected override void DoAdd(FdsChartPropertyVM propAdded)
        {
            PropertiesInCategory.Add(propAdded);
            StructuredSeriesProperties.Add(propAdded);
        }

        protected override void DoRemove(FdsChartPropertyVM propRemoved)
        {
            base.DoRemove(propRemoved);
            if (propRemoved != null)
            {
                StructuredSeriesProperties.Remove(propRemoved);
            }
        }

        /// <summary>
        /// The base constructor fills PropertiesInCategory without DoAdd and before
        /// StructuredSeriesProperties exists. The container is therefore created and filled from
        /// the list here. The refresh task is not awaited.
        /// </summary>
        public SeriesCategoryVM(SeriesFdsChartPropertyCategoryProxy seriesCategory) : base(seriesCategory)
        {
            seriesCategory.RefreshUndecoratedNamesAsync();
            this.StructuredSeriesProperties = new SelfOrganizingContainer<string, FdsChartPropertyVM>();
            foreach (var structuredProp in PropertiesInCategory)
            {       
                StructuredSeriesProperties.Add(structuredProp);
            }
        }
    }
}
