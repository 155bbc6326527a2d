namespace BelreVo.Platform.Application.ICS.Application.Dialogs.SizeSelection
{
    using System;
    using System.Diagnostics.Contracts;
    using BelreVo.Platform.Application.ICS.Core;

    /// <summary>
    /// UI acquiring a View model for the a Size Dialog with a label.
    /// </summary>
    public class SizeSelectionDialogViewModel : BaseDialogViewModel
    {
        #region Fields

        /// <summary>
        /// The label
        /// </summary>
        private string _label;

        /// <summary>
        /// The size
        /// </summary>
        private PhysicalSize _size;

        #endregion Fields

        #region Properties

        /// <summary>
        /// Gets the title.
        /// </summary>
        /// <value>
        /// The title.
        /// </value>
        public new string Title
        {
            get
            {
                // Title is redeclared with new only to re-expose the base value; getting and
                // setting both pass straight through, so the dialog keeps a single title.
                return base.Title;
            }

            set
            {
                base.Title = value;
            }
        }

        /// <summary>
        /// Gets the label.
        /// </summary>
        /// <value>
        /// The label.
        /// </value>
        public string Label
        {
            get
            {
                return _label;
            }

            set
            {
                // An empty string is allowed, and the constructor starts Label empty; only null is
                // rejected.
                Contract.Requires(value != null);
                // The literal name must match the property name, or bindings on Label won't see
                // the change.
                SetProperty(ref _label, value, "Label");
            }
        }

        /// <summary>
        /// Gets or sets the size.
        /// </summary>
        /// <value>
        /// The size.
        /// </value>
        public PhysicalSize Size
        {
            get
            {
                return _size;
            }

            set
            {
                // Size must never be null; the constructor seeds a 640 by 480 pixel size so the
                // getter never returns null before a caller sets one.
                Contract.Requires(value != null);
                SetProperty(ref _size, value, "Size");
            }
        }

        #endregion Properties

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="SizeSelectionDialogViewModel"/> class.  
        /// </summary>
        /// <param name="services">The services.</param>
        public SizeSelectionDialogViewModel(IServiceProvider services)
            : base(services)
        {
            // The dialog opens at 300 by 200, set before the label and size defaults.
            Width = 300;
            Height = 200;

            _label = String.Empty;
            _size = new PhysicalSize(640, 480, LengthUnit.Pixels, true);
        }

        #endregion Constructors
    }
}
