using System;
using System.Diagnostics;
using System.Windows.Markup;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    /// <summary>
    /// Boolean <see cref="bool"/> declarative markup.
    /// </summary>
    public class BoolExtension :
        MarkupExtension
    {
        #region Properties and Fields
        /// <summary>
        /// Set once in the constructor; XAML passes the value as the positional argument, e.g.
        /// {local:Bool True} gives the boxed true.
        /// </summary>
        private readonly bool _Value;

        /// <summary>
        /// Gets the value.
        /// </summary>
        public bool Value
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
        /// Initializes a new instance of the <see cref="BoolExtension"/> class.
        /// </summary>
        /// <param name="value">
        /// The value.
        /// </param>
        [DebuggerStepThrough]
        public BoolExtension(bool value)
        {
            _Value = value;
        }
        #endregion

        #region Overrides of MarkupExtension
        /// <inheritdoc />
        [DebuggerStepThrough]
        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            // Returns a boxed bool so object-typed targets get a bool and not the string "True".
            return _Value;
        }
        #endregion
    }
}
