/*
 * Mutable holder for a name and its attribute and child string lists, both starting empty.
 */
namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers
{
    using System.Collections.Generic;

    public class CustomAnnotationMetadata
    {
        public string Name;

        public IList<string> Attrs = new List<string>();

        public IList<string> Children = new List<string>();
    }
}
