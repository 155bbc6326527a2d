/*
 * Dialog state for choosing one integer precision, which starts at the caller's value. Fixed
 * bounds of 0 and 10 are exposed as read-only properties for the view to bind. The constructor
 * replaces the base size and title.
 */
using BelreVo.Platform.Application.ICS.Core;
using System;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.DecimalSelection
{
    public class DecimalSelectionDialogViewModel: BaseDialogViewModel
    {
        private readonly ObservableProperty<int> _precision;
        
        /// <summary>
        /// These constants are exposed through instance properties so that XAML bindings can reach
        /// them.
        /// </summary>
        private const int _maxPrecision = 10;
        private const int _minPrecision = 0;

        public int Precision
        {
            get
            {
                return _precision.Value;
            }

            set
            {
                _precision.Value = value;
            }
        }

        public int MaxPrecision
        {
            get
            {
                return _maxPrecision;
            }
        }

        public int MinPrecision
        {
            get
            {
                return _minPrecision;
            }
        }

        public DecimalSelectionDialogViewModel(int precision, IServiceProvider services) : base(services)
        {
            _precision = CreateProperty<int>("Precision", precision);

            // These run after the base constructor, so they override its 300 by 300 default size.
            Width = 200;
            Height = 150;
            Title = "Decimal Precision";
        }
    }
}
