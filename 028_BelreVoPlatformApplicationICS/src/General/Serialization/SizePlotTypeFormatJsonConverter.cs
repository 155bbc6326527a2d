using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;

namespace BelreVo.Platform.Application.ICS.General.Serialization
{
	/// <summary>
	/// Represents a converter for serializing <see cref="SizePlotType"/> objects.
	/// </summary>
	public class SizePlotTypeFormatJsonConverter : EnumTypeDescriptionJsonConverter<SizePlotType>
	{
		/// <summary>
		/// Initializes a new instance of the SizePlotTypeFormatJsonConverter class.
		/// </summary>
		public SizePlotTypeFormatJsonConverter() : base(SizePlotType.Default)
		{
		}
	}
}
