/*
 * Three internal modes, each tagged with a Description attribute holding a short marker string
 * that reflection can read at runtime.
 */
using System.Windows;
using System.Xml.Serialization;

using BelreVo.TaskPane.FuelService;
using BelreVo.Utilities.Office;

using BelreVo.Platform.ApplicationInterface;
using Microsoft.Win32;
using log4net;
using log4net.Appender;
using log4net.Config;
using log4net.Layout;
using System.Media;


namespace QuickReportUI
{
	internal enum eFQLMode : int
	{
		/// <summary>
		/// With no explicit values, eScreening is 0, eFql 1 and eEqualFDS 2.
		/// </summary>
		[System.ComponentModel.Description("^%")]	eScreening,
		[System.ComponentModel.Description("^=")]	eFql,
		[System.ComponentModel.Description("=FDS")]	eEqualFDS
	};
}
