using System;
using System.Diagnostics.Contracts;
using System.Text;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// This exists to standardize all things that can be done to a chart.
    /// </summary>
    public class ChartAttribute
    {
        public string ObjectName;
        public string AttributeName;
        public string AttributeValue;

        /// <summary>
        /// Creates a deep copy of an existing chart attribute
        /// </summary>
        /// <param name="toCopy">Chart attribute to copy</param>
        /// <returns>Deep copy</returns>
        public static ChartAttribute DeepCopy( ChartAttribute toCopy )
        {
            return new ChartAttribute
            {
                ObjectName = toCopy.ObjectName,
                AttributeName = toCopy.AttributeName,
                AttributeValue = toCopy.AttributeValue
            };
        }

        /// <summary>
        /// Multi-line diagnostic text, one line per field. A null field prints as ''. The result is
        /// never null.
        /// </summary>
        public override string ToString()
        {
            Contract.Ensures( Contract.Result<string>() != null );

            StringBuilder sb = new StringBuilder();
            sb.AppendFormat( "Object: '{0}'{1}", ObjectName, Environment.NewLine );
            sb.AppendFormat( "Attribute Name: '{0}'{1}", AttributeName, Environment.NewLine );
            sb.AppendFormat( "Attribute Value: '{0}'{1}", AttributeValue, Environment.NewLine );

            return sb.ToString();
        }
    }
}
