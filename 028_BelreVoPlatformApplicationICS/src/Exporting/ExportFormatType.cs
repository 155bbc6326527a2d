using System;
using System.ComponentModel;
using BelreVo.Platform.Application.ICS.General.Serialization;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Exporting
{

	/// <summary>
	/// The type of format a file can be in.
	/// </summary>
	[Serializable]
	[JsonConverter(typeof(ExportFormatTypeJsonConverter))]
	public enum ExportFormatType
	{
		/// <summary>
		/// Windows meta file.
		/// </summary>
		[Description("WMF")]
		WMF = 0,
		/// <summary>
		/// Bitmap File.
		/// </summary>
		[Description("BMP")]
		BMP = 1,
		/// <summary>
		/// Graphics Interchange Format.
		/// </summary>
		[Description("GIF")]
		GIF = 2,
		/// <summary>
		/// Excel format file.
		/// </summary>
		[Description("XLS")]
		[BelreVo.Platform.Application.ICS.General.FeatureUnavailable]
		XLS = 3,
		/// <summary>
		/// Portable Document Format.
		/// </summary>
		[Description("PDF")]
		PDF = 4,
		/// <summary>
        /// HTML file format.
		/// </summary>
		[Description("HTML")]
		[BelreVo.Platform.Application.ICS.General.FeatureUnavailable]
		HTML = 5,
		/// <summary>
		/// Encapsulated Postscript file format.
		/// </summary>
		[Description("EPS")]
		[BelreVo.Platform.Application.ICS.General.FeatureUnavailable]
		EPS = 6,
		/// <summary>
        /// Portable Network Graphic file format.
		/// </summary>
		[Description("PNG")]
		PNG = 7,
		/// <summary>
        /// XML file format.
		/// </summary>
		[BelreVo.Platform.Application.ICS.General.Optional]
		[Description("XML")]
		XML = 8,
		/// <summary>
		/// A picture for a PowerPoint slide (080's chart spooler renders it as PNG).
		/// </summary>
		[Description("PPT")]
		PowerPoint = 9

	};
}
