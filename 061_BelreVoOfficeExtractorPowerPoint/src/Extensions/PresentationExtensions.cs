/*
 * Picks the slide master used by the most slides in a PowerPoint interop presentation, falling
 * back to the presentation's own master when it has one design or no slide yields a master.
 */
using Microsoft.Office.Interop.PowerPoint;
using System.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extensions
{
    public static class PresentationExtensions
    {
        public static Master GetMostUsedSlideMaster(this Presentation interopPresentation)
        {
            var slideMaster = interopPresentation.SlideMaster;

            // A single design is taken to mean a single master, so the per-slide count is skipped.
            if (interopPresentation.Designs.Count == 1)
            {
                return slideMaster;
            }

            // Counts are keyed by master name, so masters sharing a name are merged under the
            // first one seen.
            var counter = new System.Collections.Generic.Dictionary<string, (Master slideMaster, int count)>();

            foreach (Slide slide in interopPresentation.Slides)
            {
                var sm = slide.Master;
                if (sm is { })
                {
                    if (!counter.ContainsKey(sm.Name))
                    {
                        counter.Add(sm.Name, (sm, 1));
                    }
                    else
                    {
                        counter[sm.Name] = (counter[sm.Name].slideMaster, counter[sm.Name].count + 1);
                    }
                }
            }

            // The sort is stable, so on a tie the master first met wins; an empty counter yields a
            // default pair with a null key.
            var highestCount = counter.OrderByDescending(x => x.Value.count).FirstOrDefault();

            var highestMaster = highestCount.Key is { } && highestCount.Value.count > 0 
                ? highestCount.Value.slideMaster
                : null;

            return highestMaster ?? slideMaster;
        }
    }
}
