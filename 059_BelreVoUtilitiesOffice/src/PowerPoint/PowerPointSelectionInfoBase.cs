/*
 * Base for PowerPoint selection infos: it fixes the reported application to PowerPoint and keeps
 * the application wrapper for subclasses, and each subclass supplies the raw Selection.
 */
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.PowerPoint
{
    /// <summary>
    /// Base class to hold access to PowerPoint specific information
    /// </summary>
    public abstract class PowerPointSelectionInfoBase : OfficeSelectionInfoBase
    {
        public abstract Selection PowerPointSelection
        {
            get;
        }

        public override OfficeSelectionApplication Application
        {
            get
            {
                return OfficeSelectionApplication.PowerPoint;
            }
        }

        /// <summary>
        /// Set only by the constructor and never checked for null.
        /// </summary>
        protected PowerPointApplication PowerPointApplication
        {
            get; private set;
        }

        public PowerPointSelectionInfoBase(PowerPointApplication pptApplication)
        {
            this.PowerPointApplication = pptApplication;
        }
    }
}
