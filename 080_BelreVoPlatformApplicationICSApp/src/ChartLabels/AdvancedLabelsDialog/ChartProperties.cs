/*
 * Models the sections of an advanced chart-labels dialog, each exposing a header text, a
 * plot-label flag and its labels. ChartProperties scans label texts for property names and
 * resolves them through the chart property library into a sorted, de-duplicated list. PlotLabels
 * holds a plot's main title and three subtitles and collects their picked colours into one
 * PlotTitleColors for the plot proxy. ChartHeadersFooters holds the chart header and footer.
 * ChartLabel stores left, center and right texts, and PlotChartLabel adds a colour picker seeded
 * from the plot.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.PropertyLibrary;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Property;
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.Application.ChartLabels.AdvancedLabelsDialog {
	/// <summary>
	/// Common shape for every dialog section, so the three sections can be shown as one list and
	/// told apart by IsPlotLabel.
	/// </summary>
	public abstract class AdvancedLabelsDataStructureBase : ObservableObject {

		public abstract String AccordianHeader { get; }
		public abstract Boolean IsPlotLabel { get; }
		public abstract IEnumerable<ChartLabel> ChartLabels { get; }

	}

	public class ChartProperties : AdvancedLabelsDataStructureBase {
		public override Boolean IsPlotLabel { get { return false; } }
		public override String AccordianHeader { get { return "Labels in Current Chart"; } }
		/// <summary>
		/// This section holds no labels of its own, so enumerating ChartLabels here always throws.
		/// </summary>
		public override IEnumerable<ChartLabel> ChartLabels { get { throw new NotSupportedException(); } }

		/// <summary>
		/// The collection instance is created once and then only cleared and refilled, so anything
		/// bound to it sees the changes instead of a new object.
		/// </summary>
		private readonly ObservableProperty<ObservableCollection<FdsChartPropertyVM>> _currentProperties;
		public ObservableCollection<FdsChartPropertyVM> CurrentProperties { get { return _currentProperties.Value; } }
		private readonly FdsChartPropertyLibraryVM _propLibrary;

		/// <summary>
		/// Collects every property name referenced by any of the three texts of any label, then
		/// resolves each name against the library. Names that resolve in neither lookup are dropped
		/// silently.
		/// </summary>
		public void RefreshPropertyList( IEnumerable<ChartLabel> LabelsCollection ) {
			CurrentProperties.Clear();

			var CurrentSparePropertyNames = new List<String>();
			// Every LabelPosition value is read through ChartLabel's indexer, which throws for
			// anything other than Left, Center and Right.
			Array values = Enum.GetValues( typeof( LabelPosition ) );

			foreach ( ChartLabel ChartLabel in LabelsCollection ) {
				foreach ( LabelPosition LabelPosition in values ) {
					String LabelText = ChartLabel[LabelPosition];
					CurrentSparePropertyNames.AddRange( Model.Property.PropertyLibrary.ParseString( LabelText ) );
				}
			}
			// Duplicates across labels and positions collapse here: parsed names "B", "A", "B"
			// become "A", "B" after the sort below.
			CurrentSparePropertyNames = CurrentSparePropertyNames.Distinct().ToList();
			CurrentSparePropertyNames.Sort();

			foreach ( string propertyName in CurrentSparePropertyNames ) {
				// The Series category is tried first, so a name present both there and elsewhere
				// resolves to the series entry.
				FdsChartPropertyVM tempProp = _propLibrary.GetProperty(propertyName, FdsChartPropertyCategoryType.Series);

				// Looked up twice, as ids are not unique for series.
				if(tempProp == null) 
					tempProp = _propLibrary.GetProperty(propertyName);
				
				if (tempProp != null)
					CurrentProperties.Add(tempProp);
			}
		}

		public ChartProperties( IEnumerable<ChartLabel> LabelsCollection, FdsChartPropertyLibraryVM propLibrary ) {
			if ( propLibrary == null )
				throw new ArgumentNullException( "propLibrary" );
			if(LabelsCollection == null )
				throw new ArgumentNullException( "LabelsCollection" );

			// The library and the collection must exist before RefreshPropertyList runs, because
			// it uses both.
			_propLibrary = propLibrary;
			_currentProperties = CreateProperty( "CurrentProperties", new ObservableCollection<FdsChartPropertyVM>() );
			RefreshPropertyList( LabelsCollection );
		}
	}
	
	public class PlotLabels : AdvancedLabelsDataStructureBase {

		private readonly Int32 _plotNum;
		public Int32 PlotNum { get { return _plotNum; } }
		public override Boolean IsPlotLabel { get { return true; } }

		/// <summary>
		/// Name of plot as described in the chart book
		/// Will not be the same as the series only plots.
		/// </summary>
		public readonly String PlotName;
		/// <summary>
		/// The same proxy is shared with all four labels and is the target of ApplyTitleColors.
		/// </summary>
		private readonly Model.Proxies.PlotProxy _plot;

		private readonly ObservableProperty<PlotChartLabel> _mainLabel;
		private readonly ObservableProperty<PlotChartLabel> _subLabel1;
		private readonly ObservableProperty<PlotChartLabel> _subLabel2;
		private readonly ObservableProperty<PlotChartLabel> _subLabel3;
		/// <summary>
		/// Yields in fixed order: main title, then subtitles 1 to 3.
		/// </summary>
		public override IEnumerable<ChartLabel> ChartLabels { get {
			yield return MainLabel;
			yield return SubLabel1;
			yield return SubLabel2;
			yield return SubLabel3;

		} }

		/// <summary>
		/// Gathers the current picker choices and passes them to the plot proxy in one call.
		/// </summary>
		public void ApplyTitleColors() {
			_plot.SetTitleColorsAsync( GetTitleColors() );
		}

		public Model.PlotTitleColors GetTitleColors() {
			var result = new Dictionary<LabelLocation, Model.TitleColorOption>();
			// OfType skips a label that has been set to null. Dictionary.Add throws if two labels
			// share a Location, so each slot must hold a label of its own location.
			foreach( var label in ChartLabels.OfType<PlotChartLabel>() ) {
				result.Add( label.Location, label.ColorOptionPicker.CurrentOption.GetTitleColorOption() );
			}

			return new Model.PlotTitleColors( result );
		}


		/// <summary>
		/// PlotNum is zero-based; plot number 0 shows as "Plot 1".
		/// </summary>
		public override String AccordianHeader { get { return "Plot " + (PlotNum + 1); } }
		public PlotChartLabel MainLabel { get { return _mainLabel.Value; } set { _mainLabel.Value = value; } }
		public PlotChartLabel SubLabel1 { get { return _subLabel1.Value; } set { _subLabel1.Value = value; } }
		public PlotChartLabel SubLabel2 { get { return _subLabel2.Value; } set { _subLabel2.Value = value; } }
		public PlotChartLabel SubLabel3 { get { return _subLabel3.Value; } set { _subLabel3.Value = value; } }
		public PlotChartLabel this [LabelLocation labelLocation] {
			get {
				switch (labelLocation) {
				case LabelLocation.MainTitle:
					return MainLabel;
				case LabelLocation.Subtitle1:
					return SubLabel1;
				case LabelLocation.Subtitle2:
					return SubLabel2;
				case LabelLocation.Subtitle3:
					return SubLabel3;
				// Header and footer belong to ChartHeadersFooters, so a plot reports none for them
				// and ignores writes to them.
				case LabelLocation.Header:
				case LabelLocation.Footer
				:
					return null;
				// Only a value outside the LabelLocation enum reaches this branch.
				default:
					throw new InvalidEnumArgumentException("labelLocation", (Int32) labelLocation, typeof(LabelLocation));
				}
			}
			set {
				switch (labelLocation) {
				case LabelLocation.MainTitle:
					MainLabel = value;
					break;
				case LabelLocation.Subtitle1:
					SubLabel1 = value;
					break;
				case LabelLocation.Subtitle2:
					SubLabel2 = value;
					break;
				case LabelLocation.Subtitle3:
					SubLabel3 = value;
					break;
				case LabelLocation.Header:
				case LabelLocation.Footer
				:
					break;
				default:
					throw new InvalidEnumArgumentException("labelLocation", (Int32) labelLocation, typeof(LabelLocation));
				}
			}
		}
		/// <summary>
		/// PlotName is copied once here, so a later rename of the plot is not reflected.
		/// </summary>
		public PlotLabels( Int32 plotNum, Model.Proxies.PlotProxy plot, IServiceProvider services ) {
			Contract.Requires(services != null);
			if ( plot == null )
				throw new ArgumentNullException( "plot" );

			_plot = plot;
			_plotNum = plotNum;
			PlotName = _plot.PlotName;
			_mainLabel = CreateProperty( "MainLabel", new PlotChartLabel( LabelLocation.MainTitle, _plot, services ) );
			_subLabel1 = CreateProperty( "SubLabel1", new PlotChartLabel( LabelLocation.Subtitle1, _plot, services ) );
			_subLabel2 = CreateProperty( "SubLabel2", new PlotChartLabel( LabelLocation.Subtitle2, _plot, services ) );
			_subLabel3 = CreateProperty( "SubLabel3", new PlotChartLabel( LabelLocation.Subtitle3, _plot, services ) );
		}
	}

	public class ChartHeadersFooters : AdvancedLabelsDataStructureBase {

		private readonly ObservableProperty<ChartLabel> _header;
		private readonly ObservableProperty<ChartLabel> _footer;
		public override String AccordianHeader { get { return "Header & Footer"; } }
		/// <summary>
		/// Returns true like PlotLabels, so IsPlotLabel alone does not separate this section from a
		/// plot section.
		/// </summary>
		public override Boolean IsPlotLabel { get { return true; } }
		public override IEnumerable<ChartLabel> ChartLabels { get {
			yield return Header;
			yield return Footer;
		} }
		public ChartLabel Header { get { return _header.Value; } set { _header.Value = value; } }
		public ChartLabel Footer { get { return _footer.Value; } set { _footer.Value = value; } }
		public ChartLabel this [LabelLocation labelLocation] {
			get {
				switch (labelLocation) {
				case LabelLocation.Header:
					return Header;
				case LabelLocation.Footer
				:
					return Footer;
				// Plot title locations have no slot here: reads give null and writes are ignored.
				default:
					return null;
				}
			}
			set {
				switch (labelLocation) {
				case LabelLocation.Header:
					Header = value;
					break;
				case LabelLocation.Footer
				:
					Footer = value;
					break;
				}
			}
		}

		public ChartHeadersFooters() {
			// Both labels are created with an empty plot name, since they are not tied to a plot.
			_header = CreateProperty( "Header", new ChartLabel( LabelLocation.Header, String.Empty ) );
			_footer = CreateProperty( "Footer", new ChartLabel( LabelLocation.Footer, String.Empty ) );
		}
	}

	public class ChartLabel : ObservableObject {

		public readonly LabelLocation Location;
		/// <summary>
		/// The name of the plot this label describes
		/// </summary>
		public readonly String PlotName;

		/// <summary>
		/// Covers all six locations handled by the sections; DisplayLocation throws
		/// KeyNotFoundException for any other value.
		/// </summary>
		private static readonly Dictionary<LabelLocation, String> PositionDisplayNames = new Dictionary<LabelLocation, String>() {
			{ LabelLocation.Header, "Header" },
			{ LabelLocation.Footer, "Footer" },
			{ LabelLocation.MainTitle, "Main Title" },
			{ LabelLocation.Subtitle1, "Subtitle 1" },
			{ LabelLocation.Subtitle2, "Subtitle 2" },
			{ LabelLocation.Subtitle3, "Subtitle 3" }
		};

		public string DisplayLocation { get { return PositionDisplayNames[Location]; } }

		private readonly ObservableProperty<Boolean> _isActive;
		private readonly ObservableProperty<String> _leftTitle;
		private readonly ObservableProperty<String> _centerTitle;
		private readonly ObservableProperty<String> _rightTitle;

		public String this [LabelPosition labelPosition] {
			get {
				switch (labelPosition) {
				case LabelPosition.Left:
					return LeftTitle;
				case LabelPosition.Center:
					return CenterTitle;
				case LabelPosition.Right:
					return RightTitle;
				// The getter rejects an unknown position, while the setter below ignores it
				// without error.
				default:
					throw new ArgumentException( "No matching label", "labelPosition" );
				}
			}
			set {
				switch (labelPosition) {
				case LabelPosition.Left:
					LeftTitle = value;
					break;
				case LabelPosition.Center:
					CenterTitle = value;
					break;
				case LabelPosition.Right:
					RightTitle = value;
					break;
				}
			}
		}

		public Boolean IsActive { get { return _isActive.Value; } set { _isActive.Value = value; } }
		public String LeftTitle { get { return _leftTitle.Value; } set { _leftTitle.Value = value; } }
		public String CenterTitle { get { return _centerTitle.Value; } set { _centerTitle.Value = value; } }
		public String RightTitle { get { return _rightTitle.Value; } set { _rightTitle.Value = value; } }
		/// <summary>
		/// A null plotName is rejected but an empty one is allowed. A new label starts inactive
		/// with all three texts empty.
		/// </summary>
		public ChartLabel( LabelLocation location, String plotName ) {
			if( plotName == null)
				throw new ArgumentNullException( "plotName");
			Location = location;
			PlotName = plotName;
			_isActive = CreateProperty( "IsActive", false );
			_leftTitle = CreateProperty( "LeftTitle", String.Empty );
			_centerTitle = CreateProperty( "CenterTitle", String.Empty );
			_rightTitle = CreateProperty( "RightTitle", String.Empty );
		}
	}

	public partial class PlotChartLabel : ChartLabel {
		private readonly TitleColorOptionPickerViewModel _colorOptionPicker;
		private readonly Model.Proxies.PlotProxy _plot;
		public TitleColorOptionPickerViewModel ColorOptionPicker { get { return _colorOptionPicker; } }
		public Model.Proxies.PlotProxy Plot { get { return _plot; } }

		/// <summary>
		/// A title of the plot, its colour picker starting from the plot's colour for that title.
		/// </summary>
		public PlotChartLabel( LabelLocation location, Model.Proxies.PlotProxy plot, IServiceProvider services )
			: base( location, plot.PlotName ) {
			_plot = plot;
			// The picker starts from the colour the plot already holds for this label's location.
			// Because the base constructor reads plot.PlotName first, a null plot fails there
			// before this line.
			_colorOptionPicker = new TitleColorOptionPickerViewModel( plot.TitleColors.GetTitleColor( location ), services );
		}
	}
}
