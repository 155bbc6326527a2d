using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
	/// <summary> 
	/// Custom formula view model
	/// </summary> 
	public class CustomFormulaViewModel : ViewModelBase
	{
		public CustomFormulaViewModel()
		{
		}

		/// <summary>
		/// Copies the custom fields from a formula definition. Only the first source becomes
		/// Library; with no sources Library stays null.
		/// </summary>
		public CustomFormulaViewModel(FormulaDefinitionViewModel fdvm)
		{
			Name = fdvm.Name;
			IsScreening = fdvm.IsScreening;
			if (fdvm.Sources != null && fdvm.Sources.Count > 0)
			{
				Library = fdvm.Sources[0];
			}
			Description = fdvm.Description;
			Equivalence = fdvm.Equivalence;
			Heading = fdvm.CustomHeading;
			LongDescription = fdvm.CustomLongDescription;
			Analyst = fdvm.CustomAnalyst;
			Category = fdvm.CustomCategory;
			Date = fdvm.CustomDate;
			RelativeType = fdvm.RelativeType;
			ExcelFormat = fdvm.ExcelFormat;
		}

		/// <summary>
		/// Copy of another custom formula with Equivalence replaced by code. IsCompletelyRedefined
		/// is set separately because the full constructor has no parameter for it.
		/// </summary>
		public CustomFormulaViewModel(CustomFormulaViewModel cfvm, string code)
			: this(cfvm.Name, cfvm.IsScreening, cfvm.Library, cfvm.Description, code, cfvm.Analyst, cfvm.Heading, cfvm.LongDescription, cfvm.Category, cfvm.Date, cfvm.RelativeType, cfvm.ExcelFormat)
		{
			IsCompletelyRedefined = cfvm.IsCompletelyRedefined;
		}

		/// <summary>
		/// Arguments are positional and all strings except isScreening, so order matters:
		/// equivalence, then analyst, then heading.
		/// </summary>
		public CustomFormulaViewModel(string name, bool isScreening, string library, string description, string equivalence, string analyst, string heading, string longDescription, string category, string date, string relativeType, string excelFormat)
		{
			Name = name;
			IsScreening = isScreening;
			Library = library;
			Description = description;
			Equivalence = equivalence;
			Analyst = analyst;
			Heading = heading;
			LongDescription = longDescription;
			Category = category;
			Date = date;
			RelativeType = relativeType;
			ExcelFormat = excelFormat;
		}

		#region Fields
		/// <summary> 
		/// Gets or sets the name.  
		/// </summary> 
		/// <value>The name.</value> 
		private string _name;
		public string Name
		{
			get
			{
				return _name;
			}
			set
			{
				_name = value;
				OnPropertyChanged("Name");
			}
		}

		/// <summary> 
		/// Gets or sets the screening.  
		/// </summary> 
		/// <value>The screening.</value> 
		private bool _isScreening;
		public bool IsScreening
		{
			get
			{
				return _isScreening;
			}
			set
			{
				_isScreening = value;
				OnPropertyChanged("IsScreening");
			}
		}

		/// <summary> 
		/// Gets or sets the library.  
		/// </summary> 
		/// <value>The library.</value> 
		private string _library;
		public string Library
		{
			get
			{
				return _library;
			}
			set
			{
				_library = value;
				OnPropertyChanged("Library");
			}
		}

		/// <summary> 
		/// Gets or sets the description.  
		/// </summary> 
		/// <value>The description.</value> 
		private string _description;
		public string Description
		{
			get
			{
				return _description;
			}
			set
			{
				_description = value;
				OnPropertyChanged("Description");
			}
		}

		/// <summary> 
		/// Gets or sets the equivalence.  
		/// </summary> 
		/// <value>The equivalence.</value> 
		private string _equivalence;
		public string Equivalence
		{
			get
			{
				return _equivalence;
			}
			set
			{
				_equivalence = value;
				OnPropertyChanged("Equivalence");
			}
		}
		
		#region customs
		/// <summary> 
		/// Gets or sets the analyst.  
		/// </summary> 
		/// <value>The analyst.</value> 
		private string _analyst;
		public string Analyst
		{
			get
			{
				return _analyst;
			}
			set
			{
				_analyst = value;
				OnPropertyChanged("Analyst");
			}
		}

		/// <summary> 
		/// Gets or sets the category.  
		/// </summary> 
		/// <value>The category.</value> 
		private string _category;
		public string Category
		{
			get
			{
				return _category;
			}
			set
			{
				_category = value;
				OnPropertyChanged("Category");

			}
		}

		/// <summary> 
		/// Gets or sets the heading.  
		/// </summary> 
		/// <value>The heading.</value> 
		private string _heading;
		public string Heading
		{
			get
			{
				return _heading;
			}
			set
			{
				_heading = value;
				OnPropertyChanged("Heading");
			}
		}

		/// <summary> 
		/// Gets or sets the long description.  
		/// </summary> 
		/// <value>The long description.</value> 
		private string _longDescription;
		public string LongDescription
		{
			get
			{
				return _longDescription;
			}
			set
			{
				_longDescription = value;
				OnPropertyChanged("LongDescription");
			}
		}

		/// <summary> 
		/// Gets or sets the date.  
		/// </summary> 
		/// <value>The date.</value> 
		private string _date;
		public string Date
		{
			get
			{
				return _date;
			}
			set
			{
				_date = value;
				OnPropertyChanged("Date");
			}
		}

		/// <summary> 
		/// Gets or sets the excel format.  
		/// </summary> 
		/// <value>The excel format.</value> 
		private string _excelFormat;
		public string ExcelFormat
		{
			get
			{
				return _excelFormat;
			}
			set
			{
				_excelFormat = value;
				OnPropertyChanged("ExcelFormat");
			}
		}

		/// <summary> 
		/// Gets or sets the relative type.  
		/// </summary> 
		/// <value>The relative type.</value> 
		private string _relativeType;
		public string RelativeType
		{
			get
			{
				return _relativeType;
			}
			set
			{
				_relativeType = value;
				OnPropertyChanged("RelativeType");
			}
		}

		#endregion customs

		/// <summary> 
		/// Gets or sets the complete change.  
		/// </summary> 
		/// <value>The complete change.</value> 
		public bool IsCompletelyRedefined
		{
			get;
			set;
		}

		#endregion Fields
	}
}
