/*
 * Event arguments carrying one annotation name, fixed by the constructor because the setter is
 * private.
 */
using BelreVo.Interop.WelleDorUnicode;

namespace BelreVo.Platform.Application.ICS.General
{
    public class StartInteractionEventArgs : ICS_ChartEventArgs
    {
        public StartInteractionEventArgs(string annotation)
        {
            AnnotationName = annotation;
        }

        public string AnnotationName { get; private set; }
    }


}
