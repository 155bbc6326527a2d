/*
 * Lets a composite series have its user attributes overridden: the change goes through the
 * inherited ChangeUserAttribute and is followed by a call to the series' OverrideCompInfo.
 */
using System;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Attribute;

namespace BelreVo.Platform.Application.ICS.Model
{
   public class CompSeriesAttributesManager : AttributesManager
   {
      private readonly ICS_CompSeries _compSeries;

      /// <summary>
      /// The base is built with a dispatcher over an empty map, and the base constructor runs
      /// before the null check below, so a null series reaches the base constructor first.
      /// </summary>
      public CompSeriesAttributesManager(ICS_State state, ICS_CompSeries compSeries)
         : base(state, compSeries, new AttributeDispatcher<ICS_CompSeries>(compSeries,
            new Dictionary<string, AttributeDispatchInfo<ICS_CompSeries>>())
         )
      {
         if (ReferenceEquals(compSeries, null))
         {
            throw new ArgumentException("CompSeriesAttributesManager must have an ICS_CompSeries as its parent object.",
               "compSeries");
         }

         _compSeries = compSeries;
      }

      public void OverrideUserAttribute(string attrName, string attrValue)
      {
         if(ReferenceEquals(null, attrName))
         {
            throw new ArgumentNullException("attrName");
         }
         if(ReferenceEquals(null, attrValue))
         {
            throw new ArgumentNullException("attrValue");
         }
         // An empty name is ignored without error, once the null checks have passed.
         if (attrName == string.Empty)
         {
            return;
         }
         ChangeUserAttribute(attrName, attrValue);
         _compSeries.OverrideCompInfo();
      }
   }
}
