/*
 * Renders the chart held by the IChartWrapper service into a MemoryStream in one export format,
 * chosen at construction, and reports it through SpoolChartCompleted. SpoolChartAsync queues the
 * render on the UI through the coordinator, so the event fires on the UI after the stream is
 * built. An output size from two environment variables, when valid, replaces every caller's size.
 */
using System;
using System.IO;
using System.Windows;

using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Exporting;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Utility;
using BelreVo.Platform.Application.ICS.Utilities;


namespace BelreVo.Platform.Application.ICS.Application.BatchJobApplication {
	public class MemoryStreamChartSpooler : ISpoolChart {
		public event SpoolChartCompletedHandler SpoolChartCompleted;

		public MemoryStreamChartSpooler(IServiceProvider services, ExportFormatType formatType) {
			if(services == null) {
				throw new ArgumentNullException("services");
			}

			this.Coordinator = services.GetService<ICoordinator>();
			if(this.Coordinator == null) {
				throw new InvalidOperationException(IcsApplicationStrings.CoordinatorServiceRequiredError);
			}

			this.Chart = services.GetService<IChartWrapper>();
			if(this.Chart == null) {
				throw new InvalidOperationException("FDSChart service required.");
			}

			this.Format = formatType;
			// The override is read once here; later changes to the environment have no effect on
			// this instance.
			_outputSizeOverride = GenerateOutputSizeOverride();
		}

		private Size GenerateOutputSizeOverride() {
			int widthOverride = EnvironmentVariable.BatchExportPageSizeWidthOverride;
			int heightOverride = EnvironmentVariable.BatchExportPageSizeHeightOverride;
			// If either variable is NA, no override applies, even when the other is valid.
			if(widthOverride == NA.Val || heightOverride == NA.Val) {
				return Size.Empty;
			}

			// Both sides must lie in 1..7000 inclusive; for example, 8000 by 600 yields
			// Size.Empty, so neither side is overridden.
			if(widthOverride < 1 || heightOverride < 1) {
				return Size.Empty;
			}

			// Max size of 7000px by 7000px
			if(widthOverride > 7000 || heightOverride > 7000) {
				return Size.Empty;
			}

			return new Size(NaConvert.Convert<double>(widthOverride), NaConvert.Convert<double>(heightOverride));
		}

		public void SpoolChartAsync(Size outputSize, int outputResolution) {
			SpoolChartAsync(outputSize, outputResolution, null);
		}

		/// <summary>
		/// The render and the event both run inside the scheduled UI action, and userState is
		/// handed back unchanged in the event arguments.
		/// </summary>
		public void SpoolChartAsync(Size outputSize, int outputResolution, object userState) {			
			this.Coordinator.ScheduleOnUI(() => {
				SpoolChartCompletedEventArgs evtArgs = SpoolChartImpl(outputSize, outputResolution, userState);
				RaiseSpoolChartCompleted(evtArgs);
			});
		}

		private SpoolChartCompletedEventArgs SpoolChartImpl(Size outputSize, int outputResolution, object userState) {
			IChartWrapper chart = this.Chart;

			// A valid override replaces the caller's size for every format that takes one.
			if(!_outputSizeOverride.IsEmpty) {
				outputSize = _outputSizeOverride;
			}

			MemoryStream outputStream;
			switch(Format) {
			case ExportFormatType.PNG:
				outputStream = chart.CreatePngStream(outputSize, outputResolution);
				break;
			case ExportFormatType.GIF:
				outputStream = chart.CreateGifStream(outputSize, outputResolution);
				break;
			case ExportFormatType.PDF:
				// PDF always uses 96 as its resolution, whatever outputResolution was passed.
				outputStream = chart.CreatePdfStream(outputSize, 96);
				break;
			case ExportFormatType.WMF:
				outputStream = chart.CreateMetafileStream(outputSize, outputResolution);
				break;
			case ExportFormatType.PowerPoint:
				// PowerPoint output is produced as a PNG stream.
				outputStream = chart.CreatePngStream(outputSize, outputResolution);
				break;
			case ExportFormatType.XLS:
				// XLS output takes neither size nor resolution.
				outputStream = chart.CreateXmlStream();
				break;
			default:
				throw new NotImplementedException(string.Format("Format not supported. Format: '{0}'", Format.ToString()));
			}

			// A null stream is only logged; it is still returned to event subscribers.
			if(outputStream == null) {
				AtlasLogger.Error(
					string.Format(
						"Generated null image stream.\nSize: {0}\nDPI: {1}\n Format: {2}",
						outputSize,
						outputResolution,
						Format.ToString("g")));
			}
			return new SpoolChartCompletedEventArgs(outputStream, userState);
		}

		private void RaiseSpoolChartCompleted(SpoolChartCompletedEventArgs e) {
			SpoolChartCompletedHandler localEvent = this.SpoolChartCompleted;
			if(localEvent != null) {
				localEvent(this, e);
			}
		}

		private readonly Size _outputSizeOverride;

		private ICoordinator Coordinator { get; set; }

		private IChartWrapper Chart { get; set; }

		private ExportFormatType Format { get; set; }
	}
}
