using System;
using System.Diagnostics;
using System.Windows.Markup;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    /// <summary>
    /// Numeric <see cref="double"/> declarative markup.
    /// </summary>
    public class DoubleExtension :
        MarkupExtension
    {
        #region Properties and Fields
        /// <summary>
        /// Set once in the constructor; XAML passes the number as the positional argument, e.g.
        /// {local:Double 1.5} gives the boxed double 1.5.
        /// </summary>
        private readonly double _Value;

        /// <summary>
        /// Gets the value.
        /// </summary>
        public double Value
        {
            [DebuggerStepThrough]
            get
            {
                return _Value;
            }
        }
        #endregion

        #region Construction
        /// <summary>
        /// Initializes a new instance of the <see cref="DoubleExtension"/> class.
        /// </summary>
        /// <param name="value">
        /// The value.
        /// </param>
        [DebuggerStepThrough]
        public DoubleExtension(double value)
        {
            _Value = value;
        }
        #endregion

        #region Overrides of MarkupExtension
        /// <inheritdoc />
        [DebuggerStepThrough]
        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            // Returns a boxed double, the exact type a double property needs, instead of a string
            // from markup.
            return _Value;
        }
        #endregion
    }
}
