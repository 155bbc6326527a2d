using System;
using System.Diagnostics;
using System.Windows.Markup;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    /// <summary>
    /// Numeric <see cref="int"/> declarative markup.
    /// </summary>
    public class IntExtension :
        MarkupExtension
    {
        #region Properties and Fields
        /// <summary>
        /// Set once in the constructor; XAML passes the number as the positional argument, e.g.
        /// {local:Int 5} gives the boxed int 5.
        /// </summary>
        private readonly int _Value;

        /// <summary>
        /// Gets the value.
        /// </summary>
        public int Value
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
        /// Initializes a new instance of the <see cref="IntExtension"/> class.
        /// </summary>
        /// <param name="value">
        /// The value.
        /// </param>
        [DebuggerStepThrough]
        public IntExtension(int value)
        {
            _Value = value;
        }
        #endregion

        #region Overrides of MarkupExtension
        /// <inheritdoc />
        [DebuggerStepThrough]
        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            // Returns a boxed int so that properties typed int get an int instead of the string
            // XAML would otherwise supply.
            return _Value;
        }
        #endregion
    }
}
