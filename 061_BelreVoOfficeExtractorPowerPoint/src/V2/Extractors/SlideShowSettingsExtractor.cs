/*
 * Builds a schema SlideShowSettings from cached slide-show settings, copying only the eight fields
 * the query flags. Both arguments must be present and the query's compiled Where must accept the
 * cached settings, or the method returns null. The fields are independent, so a query can ask for
 * StartingSlide and EndingSlide without RangeType. Any flag that is null or false leaves its field
 * null.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class SlideShowSettingsExtractor
    {
        
        internal static BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.SlideShowSettings ExtractSlideShowSettings(ICachedSlideShowSettings cached, SlideShowSettingsQuery query)
        {
            if (cached == null || query == null)
            {
                return null;
            }

            CompiledSlideShowSettingsWhere filter = CompiledSlideShowSettingsWhere.From(query.Where);
            if (filter == null || filter.Matches(cached))
            {
                SlideShowSettings populated = new SlideShowSettings();
                
                populated.ShowType = (query.ShowType == true) ? cached.ShowType : null;

                populated.ShowWithAnimation = (query.ShowWithAnimation == true) ? cached.ShowWithAnimation : null;

                populated.ShowWithNarration = (query.ShowWithNarration == true) ? cached.ShowWithNarration : null;

                populated.LoopUntilStopped = (query.LoopUntilStopped == true) ? cached.LoopUntilStopped : null;

                // For example, with only StartingSlide and EndingSlide flagged true, the result
                // holds those two values and null for the other six fields.
                populated.StartingSlide = (query.StartingSlide == true) ? cached.StartingSlide : null;

                populated.EndingSlide = (query.EndingSlide == true) ? cached.EndingSlide : null;

                populated.AdvanceMode = (query.AdvanceMode == true) ? cached.AdvanceMode : null;

                populated.RangeType = (query.RangeType == true) ? cached.RangeType : null;


                return populated;
            }

            return null;

            
        }
    }
}
