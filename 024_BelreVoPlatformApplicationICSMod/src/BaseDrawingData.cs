using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.Contracts;
using System.Linq;

using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;


namespace BelreVo.Platform.Application.ICS.Model {
	/// <summary>
	/// Base drawing data class for all drawing data.
	/// </summary>
	[JsonObject(MemberSerialization.OptIn)]
	public class BaseDrawingData {

		/// <summary>
		/// Maximum processed version number for the old scheme we use.
		/// </summary>
		public const int MaxLegacyVersionNum = 3;

		/// <summary>
		/// Applies the specified configuration options to this instance of <see cref="BaseDrawingData"/>.
		/// </summary>
		/// <param name="options">Collection of configuration options.</param>
		public void ApplyDefaultConfigurationOptions( IEnumerable<ConfigurationOption> options ) {
			// Contract.Requires is only checked when contract rewriting is enabled; otherwise a
			// null options throws from the foreach instead.
			Contract.Requires( options != null );
			foreach ( var option in options ) {
				// Options already present are left alone, so defaults never overwrite values the
				// drawing already holds.
				_configurationOptions.AddIfMissing( option );
			}
		}
		
		/// <summary>
		/// Applies the specified configuration option to this instance of <see cref="BaseDrawingData"/>.
		/// </summary>
		/// <param name="configOption">The configuration option.</param>
		public void ApplyConfigurationOption( ConfigurationOption configOption ) {
			// Unlike the defaults path, this replaces an existing option with the same identity.
			_configurationOptions.AddOrUpdate( configOption );
		}

		/// <summary>
		/// Gets the configuration options for this instance of <see cref="BaseDrawingData"/>.
		/// </summary>
		/// <returns>Collections of configurations options.</returns>
		public IEnumerable<ConfigurationOption> GetConfigurationOptions() {
			return _configurationOptions;
		}

		/// <summary>
		/// Collection of configuration options for this drawing.
		/// </summary>
		protected ConfigurationOptionCollection _configurationOptions = new ConfigurationOptionCollection();

		DrawingChartModes _modes;
		string _name = string.Empty;
		string _parent = string.Empty;
		BelreVo.Platform.Application.ICS.General.Drawings.DrawingTools _toolType;

		/// <summary>
		/// Version numbers of this instance, keyed by the version key of each class in the hierarchy.
		/// </summary>
		protected readonly Dictionary< string, int > _versionNumbers = new Dictionary< string, int >();

		/// <summary>
		/// This variable holds the user set custom attributes.
		/// </summary>
		List< string > _extraAttributes = new List<string>();

		/// <summary>
		/// Creates a new instance of the <see cref="BaseDrawingData" /> class.
		/// </summary>
		public BaseDrawingData() {
			// Each class in the hierarchy adds its own key, so a derived instance's version
			// dictionary holds one entry per level, for example BASEDATA=1 and TWOPOINTDATA=3.
			_versionNumbers.Add( VersionKey, VersionNum );
			RawFdsChartAxis = String.Empty;
		}

		/// <summary>
		/// Creates a new instance of the <see cref="BaseDrawingData" /> class.
		/// </summary>
		/// <param name="bdd">The BaseDrawingData.</param>
		protected BaseDrawingData( BaseDrawingData bdd ) {
			Name = bdd.Name;
			Parent = bdd.Parent;
			Modes = bdd.Modes;
			ToolType = bdd.ToolType;
			ExtraAttributes = new List<string>( bdd.ExtraAttributes );
			this.RawFdsChartAxis = bdd.RawFdsChartAxis;

			// NOTE: The version number should always be reset to the latest version number of the implementing class,
			// we have no need to preserve anything from previous versions.
			_versionNumbers.Add( VersionKey, VersionNum );
		}

		/// <summary>
		/// Verify that this drawing data has invariants with which it complies,
		/// and make be optional corrections to bring this instance to an acceptable state if the need arises.
		/// </summary>
		public virtual void ValidateAndCorrect() {}
		

		/// <summary>
		/// Determines whether the specified other is equal to this instance.
		/// </summary>
		/// <param name="other">The other object.</param>
		/// <returns></returns>
		public virtual bool IsEqualTo(BaseDrawingData other) {
			if (other == null) {
				return false;
			}

			// Reference equality is a shortcut; a same-reference pair also passes every field
			// check below.
			if (this == other) {
				return true;
			}

			// The exact runtime type must match, so a derived instance never equals a base
			// instance even when all shared fields agree.
			return GetType() == other.GetType() &&
				   Modes == other.Modes &&
				   Name == other.Name &&
				   Parent == other.Parent &&
				   ToolType == other.ToolType &&
				   (ExtraAttributes.Count == other.ExtraAttributes.Count &&
				    ExtraAttributes.SequenceEqual(other.ExtraAttributes, StringComparer.Ordinal));
		}

		/// <summary>
		/// Determines a data id for this instance of <see cref="BaseDrawingData" />
		/// </summary>
		/// <returns>The data id.</returns>
		public virtual int GetDataId() {
			unchecked
			{
				// Name and Parent setters turn null into an empty string, so the null branches
				// only matter if the fields are set directly.
				var hashCode = (_name != null ? _name.GetHashCode() : 0);
				hashCode = (hashCode * 397) ^ (_parent != null ? _parent.GetHashCode() : 0);
				hashCode = (hashCode * 397) ^ _modes.GetHashCode();
				hashCode = (hashCode * 397) ^ _toolType.GetHashCode();

				// Starts at 19 so an absent list and an empty list hash the same.
				var extraAttrHash = 19; // the value doesn't really matter
				if (_extraAttributes != null)
				{
					// XOR makes this part independent of attribute order, and two equal attributes
					// cancel each other out, unlike the ordinal sequence check in IsEqualTo.
					extraAttrHash = _extraAttributes.Aggregate(19, (i, s) => i ^ (s != null ? s.GetHashCode() : 0));
				}
				// string.GetHashCode can differ between processes, so this id is only stable
				// within one run.
				hashCode = (hashCode * 397) ^ extraAttrHash;
				return hashCode;
			}
		}

		/// <summary>
		/// Name of the drawing.
		/// </summary>
		[JsonProperty( "NAME" )]
		public string Name {
			get {
				return _name;
			}
			set {
				// Null is stored as an empty string, so Name is never null after construction.
				_name = value ?? String.Empty;
			}
		}

		/// <summary>
		/// Name of the parent drawing object.  this is a back pointer so that we can re-create groupings.
		/// </summary>
		[JsonProperty( "PARENT" )]
		public string Parent {
			get {
				return _parent;
			}
			set {
				_parent = value ?? String.Empty;
			}
		}

		/// <summary>
		/// Charting modes supported by this tool.
		/// </summary>
		[JsonProperty( "MODES" )]
		public DrawingChartModes Modes {
			get {
				return _modes;
			}
			set {
				_modes = value;
			}
		}

		/// <summary>
		/// Type of drawing tool.
		/// </summary>
		[JsonProperty( "TOOLTYPE" )]
		[JsonConverter(typeof(EnumTypeDescriptionJsonConverter<DrawingTools>))]
		public BelreVo.Platform.Application.ICS.General.Drawings.DrawingTools ToolType {
			get {
				return _toolType;
			}
			set {
				_toolType = value;
			}
		}

		/// <summary>
		/// The chart axis to which each series is attached.  Each character represents a series, and the character at a specified position (0-based)
		/// in this string represents the axis ( 'l' denotes the left axis and 'r' denotes the right axis) to which that series is attached.
		/// </summary>
		public string RawFdsChartAxis { get; set; }

		/// <summary>
		/// Verify that the configuration option tooltypes match the drawing data tooltype.
		/// </summary>
		/// <param name="toolType">The tool type.</param>
		/// <param name="configurationOptions">The configuration options.</param>
		/// <exception cref="System.InvalidOperationException">Thrown when a configuration option is found that does not match.</exception>
		[Conditional( "DEBUG" )]
		static void VerifyConfigurationOptionTooltype(DrawingTools toolType, IEnumerable<ConfigurationOption> configurationOptions) {
			
			foreach (var configOption in configurationOptions) {
				if (configOption.Descriptor.ToolType != toolType) {
					throw new System.InvalidOperationException(string.Format("Attempted to change a the ToolType to {0} while a ConfigurationOption with ToolType {1}" +
																			 "already exists.", toolType, configOption.Descriptor.ToolType));
				}
			}
		}

		/// <summary>
		/// Gets version number object
		/// </summary>
		[JsonProperty("VERSION")]
		public Dictionary<string, int> VersionObj {
			get {
				return _versionNumbers;
			}
		}

        /// <summary>
        /// List of extra attributes that is passed by external VBA
        /// </summary>
        [JsonProperty("CUSTOMATTRIBUTES")]
        public List<string> ExtraAttributes
        {
            get

            {
                return this._extraAttributes;
            }

            set
            {
                // A null assignment from JSON or callers becomes an empty list, so the count and
                // hash code never see null here.
                this._extraAttributes = value ?? new List<string>();
            }
        }

        // Remember when changing this, to not add a new key/num if already there.
        /// <summary>
        /// VersionKey/VersionNum pair.
        /// </summary>
        public static string VersionKey {
                // Deserialized VERSION entries share this key; adding a second entry with the same
                // key throws from Dictionary.Add.
                get {
                    return "BASEDATA";
                }
        }

        /// <summary>
        /// Version pair number
        /// </summary>
        public static int VersionNum {
            get {
                return 1;
            }
        }

        /// <summary>
        /// Determines if this chart data supports custom attributes.
        /// </summary>
        /// <returns>True if this chart supports custom attributes, false if not.</returns>
        public virtual bool SupportsCustomAttributes() {
            return false;
        }

        /// <summary>
        /// Determines whether this instance supports the specified frequency setting.
        /// </summary>
        /// <param name="setting">The frequency setting value.</param>
        /// <returns>
        ///   <c>true</c> if the specified frequency setting is supported; otherwise, <c>false</c>.
        /// </returns>
        public bool SupportsFrequency(FrequencySetting setting) {
            // A frequency that guarantees unique x values is always supported; otherwise the tool
            // type's attribute decides, and a tool type without that attribute may fail here.
            return setting.GuaranteesUniqueValues() || ToolType.GetAttribute<SupportsNonUniqueXValuesAttribute>().Suppported;
        }

        /// <summary>
        /// Determines whether this instance supports the specified mode.
        /// </summary>
        /// <param name="mode">The mode.</param>
        /// <returns>
        ///   <c>true</c> if the mode is supported; otherwise, <c>false</c>.
        /// </returns>
        public bool SupportsMode(int mode) {
            // IMPORTANT! Make sure to keep these in sync with DrawingChartModes!
            // Values from the header file: 
            //     AbsoluteMode = 0,             // Absolute
            //     IndexMode = 1,                // Index
            //     RelativeMode = 2,             // Relative
            bool supports = false;
            // The case numbers are the external mode codes, not the DrawingChartModes flag values;
            // mode 3 falls to the warning branch.
            switch (mode) {
                case 1:
                    supports = ( Modes & DrawingChartModes.Index ) != 0;
                    break;

                case 2:
                    supports = ( Modes & DrawingChartModes.Relative ) != 0;
                    break;

                case 0:
                    supports = ( Modes & DrawingChartModes.Absolute ) != 0;
                    break;

                case 4:
                    supports = ( Modes & DrawingChartModes.YTM ) != 0;
                    break;

                case 5:
                    supports = ( Modes & DrawingChartModes.YTW ) != 0;
                    break;

                // Unknown modes are logged and reported as unsupported rather than thrown.
                default:
                    AtlasLogger.Warn( string.Format( "Tried to check if drawing data '{0}' supports unknown mode: '{1}'", Name, mode ) );
                    break;
            }
            return supports;
        }

         private static class DrawingToolsEnumCache {
            private static readonly Dictionary<string, DrawingTools> _privDic;

            static DrawingToolsEnumCache() {
                // Built once on first use; two tool types with the same description make Add throw
                // and the type initializer fail.
                _privDic = new Dictionary<string, DrawingTools>();
                foreach( DrawingTools DrawingTool in Enum.GetValues( typeof( DrawingTools ) ) ) {
                    _privDic.Add( DrawingTool.GetDescription(), DrawingTool );
                }
            }

            public static DrawingTools GetDrawingTool( string toolDesc ) {
                DrawingTools drawingTool;
                // An unknown description throws ArgumentException carrying that description; a
                // null description throws from TryGetValue.
                if( !_privDic.TryGetValue( toolDesc, out drawingTool ) ) {
                    throw new ArgumentException( toolDesc );
                }
                return drawingTool;
            }
        }

        public static BelreVo.Platform.Application.ICS.General.Drawings.DrawingTools GetDrawingToolEnum( string toolDesc ) {
            return DrawingToolsEnumCache.GetDrawingTool( toolDesc );
        }

        public void BaseDrawingUpgradeHelper( Newtonsoft.Json.Linq.JObject jObject, int jsonVersionNum ) {
            // Only version 1 JSON needs this; a stored MODES of 7 is widened to AllModes.
            if( jsonVersionNum == 1 ) {
                // The cast throws if the MODES property is missing or not an integer.
                if( (uint)jObject.Property( "MODES" ) == 7 ) {
                    this.Modes = DrawingChartModes.AllModes;
                }
            }
        }
    }
}
