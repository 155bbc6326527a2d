//
// SelectedAnnotationViewModel.cs
//
// interface with the UI, converts the type of the value in the UI
// to the correct type in the underlying model
// ----------------------------------------------------------------------

using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Media;
using System.Diagnostics.Contracts;

using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using System;
using System.ComponentModel.Composition;
using BelreVo.Platform.WelleDor;
using System.Linq;
namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions.AnnotationManager
{
	public class SelectedAnnotationViewModel : INotifyPropertyChanged
	{
		/// <summary>
		/// This is the representation of the annotation, but it will not interface
		/// will the UI, as there is not interface with how a color is stored as a
		/// system color, the UI stores it as a Windows Color
		/// </summary>
		private SelectedAnnotation _selectedAnnotation;

        /// <summary>
        /// Indicate whether this AnnotationVM should currently be presented as Editing
        /// </summary>
        private bool _editing;
        private readonly IServiceProvider _serviceProvider;

		/// <summary>
		/// This serves as an interface between the UI and the data it represents
		/// </summary>
		public SelectedAnnotation selectedAnnotation
		{
			get
			{
				return _selectedAnnotation;
			}
		}

        /// <summary>
        /// The color of the annotation, made from the model's annotation color
        /// </summary>
        public Color AnnotColor
		{
			get
			{
				return _selectedAnnotation.AnnotColor;
			}
			set
			{
				_selectedAnnotation.AnnotColor = value;
			}
		}

        /// <summary>
        /// The color of the annotation text, made from the model's text color
        /// </summary>
        public Color TextColor
		{
			get
			{
				return _selectedAnnotation.TextColor;
			}
			set
			{
				_selectedAnnotation.TextColor = value;
			}
		}

        /// <summary>
        /// The ID of the selected annotation acoording to the annotation list
        /// </summary>
        public int AnnotID
		{
			get
			{
				return _selectedAnnotation.AnnotID;
			}
			set
			{
				_selectedAnnotation.AnnotID = value;
			}
		}

        public System.Collections.ObjectModel.ObservableCollection<IcsChartTemplateLib.Filter> Filters
		{
			get
			{
				return _selectedAnnotation.Filters;
			}
			set
			{
				_selectedAnnotation.Filters = value;
			}
		}

        /// <summary>
        /// size of text in annotation
        /// </summary>
        public int TextSize
		{
			get
			{
				return _selectedAnnotation.TextSize;
			}
			set
			{
				_selectedAnnotation.TextSize = value;
			}
		}

        /// <summary>
        /// text to be presented in the chart
        /// </summary>
        public string Text
		{
			get
			{
				return _selectedAnnotation.Text;
			}
			set
			{
				_selectedAnnotation.Text = value;
			}
		}

        /// <summary>
        /// size of the marker in the chart
        /// </summary>
        public int MarkerIndexSize
		{
			get
			{
				return _selectedAnnotation.MarkerIndexSize;
			}
			set
			{
				_selectedAnnotation.MarkerIndexSize = value;
			}
		}

        /// <summary>
        /// size of text in annotation
        /// </summary>
        public int TextIndexSize
		{
			get
			{
				return _selectedAnnotation.TextIndexSize;
			}
			set
			{
				_selectedAnnotation.TextIndexSize = value;
			}
		}
		/// <summary>
		/// type of marker, index with color, square, etc.
		/// </summary>
		public int MarkerType
		{
			get
			{
				return _selectedAnnotation.MarkerType;
			}
			set
			{
				_selectedAnnotation.MarkerType = value;
			}
		}

        public List<string> Arguments
		{
			get
			{
				return _selectedAnnotation.Arguments;
			}
			set
			{
				_selectedAnnotation.Arguments = value;
				// OFDB and RelatedIRN both read the first argument, so replacing the whole list
				// must refresh both bindings; this setter is the only property setter here that
				// raises change notifications.
				NotifyPropertyChanged("OFDB");
				NotifyPropertyChanged("RelatedIRN");
			}
		}

        public string Filter
        {
            get
            {
                return _selectedAnnotation.Filter;
            }
            set
            {
                _selectedAnnotation.Filter = value;
            }
        }

        /// <summary>
        /// Checks if OFDB can be used on the selected annotation
        /// </summary>
        public bool IsOFDB
		{
			get
			{
                return _serviceProvider.GetServiceOrThrow<IStaticResourceManager>().AnnotationList.IsAnnotationOFDB(this.AnnotID);
            }
		}
        /// <summary>
        /// Checks if IRN is present on the selected annotation
        /// If it is, it is considered related and will return true
        /// </summary>
        public bool IsIRN { get {
                return _serviceProvider.GetServiceOrThrow<IStaticResourceManager>().AnnotationList.IsAnnotationIRN(this.AnnotID);
            } }
        /// <summary>
        /// Checks if a marker can be used on the selected annotation
        /// </summary>
        public bool IsMarkerable
		{
			get
			{
                // The lookup by AnnotID is repeated per name; these six series names never take a
                // marker, every other name does.
                if (_serviceProvider.GetServiceOrThrow<IStaticResourceManager>().AnnotationList.seriesToName[AnnotID].Equals("HIGHANNOTATION")
				||_serviceProvider.GetServiceOrThrow<IStaticResourceManager>().AnnotationList.seriesToName[AnnotID].Equals("LOWANNOTATION")
				||_serviceProvider.GetServiceOrThrow<IStaticResourceManager>().AnnotationList.seriesToName[AnnotID].Equals("OFDBTEXT")
				||_serviceProvider.GetServiceOrThrow<IStaticResourceManager>().AnnotationList.seriesToName[AnnotID].Equals("PORTFOLIOTEXT")
				||_serviceProvider.GetServiceOrThrow<IStaticResourceManager>().AnnotationList.seriesToName[AnnotID].Equals("INTERNALRESEARCHNOTESTEXT")
				||_serviceProvider.GetServiceOrThrow<IStaticResourceManager>().AnnotationList.seriesToName[AnnotID].Equals("SEC"))
				{
					return false;
				}
				return true;
			}
		}

        public string OFDB
		{
			get
			{
				// Returns null when the argument list is empty.
				return Arguments.FirstOrDefault();
			}
		}

        public bool RelatedIRN
		{
			get
			{
				int val;
			   // A missing or non-numeric first argument leaves val at 0, so it reads as false;
			   // only the exact value 1 reads as true.
			   int.TryParse(Arguments.FirstOrDefault(), out val);
				return val == 1;
			}
			set
			{
				// Writes "1" or "0" into the first slot, appending when the list is empty, so the
				// getter round-trips; the list is changed in place and no change notification is
				// raised.
				string putme = (value ? 1 : 0).ToString();
				if (Arguments.Count > 0)
					Arguments[0] = putme;
				else
					Arguments.Add(putme);
			}
		}

        public bool Filterable
        {
            get
            {
                return _selectedAnnotation.Filterable;
            }
        }

        public bool Tooltipable
        {
            get
            {
                return _selectedAnnotation.Tooltipable;
            }
        }

        public List<CheckBox> Checkboxes
        {
            get
            {
                return _selectedAnnotation.Checkboxes;
            }
            set
            {
                _selectedAnnotation.Checkboxes = value;
            }
        }

        public List<FilterInfo> TypeFilter
        {
            get
            {
                return _selectedAnnotation.TypeFilter;
            }
            set
            {
                _selectedAnnotation.TypeFilter = value;
            }
        }

        public bool Editing
        {
            get { return _editing; }
            set
            {
                // Not the most elegant way to synchronize the two properties as calling NotifyPropertyChanged() takes a string
                if (_editing != value)
                {
                    _editing = value;
                    NotifyPropertyChanged("Editing");
                    // Display includes the " [Editing]" suffix, so it must be re-evaluated
                    // whenever Editing actually changes.
                    NotifyPropertyChanged("Display");
                }
            }
        }

        public string Display
        {
            get
            {
                // Editing takes precedence over Custom: an edited annotation shows " [Editing]"
                // even if it also differs from its defaults.
                return _serviceProvider.GetServiceOrThrow<IStaticResourceManager>().AnnotationList.toFriendly[_selectedAnnotation.AnnotID] + (Editing ? " [Editing]" : (isCustom() ? " [Custom]" : ""));
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;
        private void NotifyPropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        public SelectedAnnotationViewModel(SelectedAnnotation annot, IServiceProvider serviceProvider)
		{
			this._selectedAnnotation = annot;
            this._editing = false;
            this._serviceProvider = serviceProvider;
        }

        public SelectedAnnotationViewModel(SelectedAnnotationViewModel toCopy, IServiceProvider serviceProvider)
			: this(toCopy.selectedAnnotation.DeepClone(), serviceProvider)
		{ }

        /// <summary>
        /// This function checks if the selected annotation differs from the
        /// corresponding annotation in the annotationList, if so, it should
        /// be displayed that it is custom rather than default.
        /// </summary>
        private bool isCustom()
        {
            // Compares against the default attributes for this AnnotID; an attribute absent from
            // the defaults is not compared.
            Dictionary<string, string> attributes = this._serviceProvider.GetServiceOrThrow<IStaticResourceManager>().AnnotationList.getAttributes[_selectedAnnotation.AnnotID];
            // Any non-zero index size or non-empty filter already counts as custom, without
            // consulting the defaults.
            bool retval = _selectedAnnotation.MarkerIndexSize != 0 ||
                            _selectedAnnotation.TextIndexSize != 0 ||
                            !_selectedAnnotation.Filter.Equals("");
            if (attributes.ContainsKey("SeriesColor"))
                retval |= !(Convert.ToInt32(attributes["SeriesColor"]) == _selectedAnnotation.ColorAsInt);
            if (attributes.ContainsKey("SeriesMarkerFontColor"))
                retval |= !(Convert.ToInt32(attributes["SeriesMarkerFontColor"]) == _selectedAnnotation.TextColorAsInt);
            if (attributes.ContainsKey("SeriesMarkerText"))
                retval |= !attributes["SeriesMarkerText"].Equals(_selectedAnnotation.Text);
            if (attributes.ContainsKey("SeriesMarkerStyle"))
                retval |= !(Convert.ToInt32(attributes["SeriesMarkerStyle"]) == _selectedAnnotation.MarkerType);
            // Any checked filter state marks the annotation as custom.
            retval |= !string.IsNullOrEmpty(_selectedAnnotation.Checks);
            return retval;
        }

        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            return Display;
        }

        public override bool Equals(Object o)
        {
            var other = o as SelectedAnnotationViewModel;
            if (other == null) { 
                return false;
            }
            // Equality is by the wrapped model, not by reference or by the Editing flag.
            return selectedAnnotation.Equals(other.selectedAnnotation);
        }

        public override int GetHashCode()
        {
            // Uses the reference hash, so two instances that are Equal can hash differently.
            return base.GetHashCode();
        }

    }
}
