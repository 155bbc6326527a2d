using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Exporting;

namespace BelreVo.Platform.Application.ICS.General.Serialization
{
	/// <summary>
	/// Represents a converter for serializing <see cref="ExportFormatType"/> objects.
	/// </summary>
	public class ExportFormatTypeJsonConverter : EnumTypeDescriptionJsonConverter<ExportFormatType>
	{
		/// <summary>
		/// Initializes a new instance of the ExportFormatTypeJsonConverter class.
		/// </summary>
		public ExportFormatTypeJsonConverter() : base(ExportFormatType.PDF)
		{
		}
	}
}
