using System;
using System.Diagnostics;
using System.Windows.Markup;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    /// <summary>
    /// Numeric <see cref="decimal"/> declarative markup.
    /// </summary>
    public class DecimalExtension :
        MarkupExtension
    {
        #region Properties and Fields
        /// <summary>
        /// Set once in the constructor; XAML passes the number as the positional argument, e.g.
        /// {local:Decimal 0.25} gives the boxed decimal 0.25.
        /// </summary>
        private readonly decimal _Value;

        /// <summary>
        /// Gets the value.
        /// </summary>
        public decimal Value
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
        /// Initializes a new instance of the <see cref="DecimalExtension"/> class.
        /// </summary>
        /// <param name="value">
        /// The value.
        /// </param>
        [DebuggerStepThrough]
        public DecimalExtension(decimal value)
        {
            _Value = value;
        }
        #endregion

        #region Overrides of MarkupExtension
        /// <inheritdoc />
        [DebuggerStepThrough]
        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            // Returns a boxed decimal so decimal-typed targets need no string conversion.
            return _Value;
        }
        #endregion
    }
}
