/*
 * A WPF view model for a multiple-entities report dialog that keeps two bound lists, formula
 * columns and identifier rows, in step with an OptMinibase report option. Load copies persisted
 * rows and columns in and pads each list with placeholder entries up to a minimum count, and the
 * count depends on whether the grid is transposed. Save strips the placeholders before writing
 * back. Setting a reference fetches an index's constituents and merges them into the rows, keeping
 * index and blank lines, and can append the index itself. A formula bar edits the columns through
 * an interface, and a width-trimmed "Based on" caption is rebuilt when the based-on settings
 * notify. A converter maps the based-on type to radio-button checked state.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Input;
using System.ComponentModel;
using System.Windows;
using System.Windows.Data;
using System.Windows.Controls;
using Forms = System.Windows.Forms;
using System.Drawing;

using BelreVo.QRLib;
using BelreVo.QRLib.Data;
using BelreVo.QRLib.Report;
using BelreVo.QRLib.Service;
using BelreVo.QRLib.UI;
using BelreVo.QRLib.UI.Controls;
using BelreVo.TaskPane.Widgets;
using Options = BelreVo.QRLib.Data.Options;

namespace QuickReportUI
{
	/// <summary>
	/// Multiple Entities Report
	/// </summary>
	class MER_ViewModel : DlgOption_ViewModel, FormulaBar.IFormulaBarViewModel
	{
		/// <summary>
		/// Minimum visible entries per axis; ColumnsCountMin and LinesCountMin swap the two when
		/// settings.transposed is true.
		/// </summary>
		private const int minFormulas = 12;
		private const int minIdentifiers = 24;
		/// <summary>
		/// May be null; OnFqlModeChange checks before using it.
		/// </summary>
		private FormulaBar formulabar;

#region class_variables
		/// <summary>
		/// Replaced by Load with the OptMinibase's own settings object, and Save assigns this same
		/// reference back.
		/// </summary>
		private OptMinibase.Settings _settings = new OptMinibase.Settings();
		private ObservableCollection<Formula> _ls_columns = new ObservableCollection<Formula>();
		private ObservableCollection<MERIdentifier> _ls_identifiers = new ObservableCollection<MERIdentifier>();
		/// <summary>
		/// Last real index on each grid axis, set by FillLsColumns and PadLsIdentifiers;
		/// notifications use the lowercase names "lsColumnsMaxIndex" and "lsLinesMaxIndex".
		/// </summary>
		private int _lsColumnsMaxIndex = 0;
		private int _lsLinesMaxIndex = 0;
		/// <summary>
		/// IsDummy treats any id starting with this prefix as a placeholder, e.g. "dummy5" from
		/// PadLsIdentifiers.
		/// </summary>
		private static string dummyID = "dummy";
		/// <summary>
		/// Shared blank row placed before an index row; rows are matched against it with IsEqual.
		/// </summary>
		private static MERIdentifier emptyLine = new MERIdentifier() { id = "" };
		/// <summary>
		/// Filled by SetRBBasedOnInfo; the text measurements in the full-description code depend on
		/// both values.
		/// </summary>
		private int rbBasedOnWidth = 0;
		private Font rbBasedOnFont;
		private string _fullDescription = "";
#endregion class_variables

		public MER_ViewModel(OptMinibase optMinibase, InvokeMode invokeMode, FormulaBar formulabar_) : base(optMinibase, invokeMode)
		{
			formulabar = formulabar_;
			// The handler ignores every property except "fullDescription".
			optMinibase.settings.basedOn.PropertyChanged += new PropertyChangedEventHandler(FullDescriptionPropertyChanged);
		}
		public override string HelpLinkKeyword() { return "MER_HelpLink"; }

#region accessors(settings)
		public OptMinibase.Settings settings
		{
			get { return _settings; }
			// Also raises eMode because eMode reads settings.fqlMode.
			set
			{
				_settings = value;
				OnPropertyChanged("settings");
				OnPropertyChanged("eMode");
			}
		}
		/// <summary>
		/// Called from the eMode setter before the new mode is stored. Leaving eEqualFDS removes
		/// the shared ticker column, and entering it inserts the ticker at position 0; the removal
		/// comes before the formula conversion and the insertion after it, so the converted list
		/// never holds the ticker.
		/// </summary>
		private void OnFqlModeChange(eFQLMode oldMode, eFQLMode newMode)
		{
			WidgetController.Mode oldWidgetMode = FQLModeTools.FQLModeToWidgetMode(oldMode);
			WidgetController.Mode newWidgetMode = FQLModeTools.FQLModeToWidgetMode(newMode);
			if(formulabar != null)
				formulabar.SetGlobalMode(newWidgetMode);

			if (oldMode == eFQLMode.eEqualFDS && newMode != eFQLMode.eEqualFDS)
			{
				LsColumns.Remove(QuickReportUI.OptMinibase.tickerColumn);
				// Writes the edited columns back and rebuilds the padded list.
				RefreshLsColumns();
			}

			// Only a change of widget mode rewrites the column formulas for the new target,
			// screening or FQL.
			if (oldWidgetMode != newWidgetMode)
			{
				Options opt = new Options();
				opt.targetMode = (newMode == eFQLMode.eScreening ? Options.eTargetMode.eScreening : Options.eTargetMode.eFql);
				opt.ls_formula = _ls_columns;
				opt.serviceType = RemoteFctCommandFactory.ServiceType.eFuelService;
				Magic.Convert(opt);
			}

			if (oldMode != newMode)
			{
				if (newMode == eFQLMode.eEqualFDS)
				{
				LsColumns.Insert(0, QuickReportUI.OptMinibase.tickerColumn);
				RefreshLsColumns();
				}
			}
		}
#endregion accessors(settings)

		public bool Load(OptMinibase optMinibase_)
		{
			//Locking the basedOn setting after the usage in settings assignment below
			OptMinibase.Settings.BasedOn savedBasedOn = new OptMinibase.Settings.BasedOn();
			// Copied first because the settings assignment below exposes the live basedOn object.
			savedBasedOn.Copy(optMinibase_.settings.basedOn);

			settings = optMinibase_.settings;

#region recup persistance(identifiers)
			// Persisted rows replace the list as copies, so edits do not touch LsRow until Save.
			if (OptMinibase().LsRow.Count != 0)
			{
				LsIdentifiers.Clear();
				foreach (MERIdentifier id in OptMinibase().LsRow)
				{
					LsIdentifiers.Add(new MERIdentifier(id));
				}
			}
			// The max index is the one left by the previous PadLsIdentifiers call, where -1 means
			// the list was empty; a saved reference then seeds the list with the index as a single
			// row.
			if (LsIdentifiersMaxIndex() == -1 && savedBasedOn.hasReference)
			{
				LsIdentifiers.Clear();
				LsIdentifiers.Add(new MERIdentifier(savedBasedOn.source, true));
			}
			PadLsIdentifiers();
#endregion

			if (settings.fqlMode != eFQLMode.eEqualFDS)
			{
				// Outside eEqualFDS the persisted hard-coded "Ticker" column is dropped before the
				// columns are built.
				int tickerIndex = OptMinibase().LsColumn.FindIndex(col => (col.type == Formula.eFormulatype.eHardCoded) && (col.formula == "Ticker"));
				if(tickerIndex >= 0)
					OptMinibase().LsColumn.RemoveAt(tickerIndex);
			}
			FillLsColumns();		//pad list with dummy formulas if needed

			if (settings.transposed)
			{
				settings.transposed = settings.transposed;
			}
			return true;
		}

		/// <summary>
		/// The formulabar argument is not used; the dictionary ends up with the currency entry
		/// alone.
		/// </summary>
		public bool GetReportOptions(ref Dictionary<string, string> reportOptions, FormulaBar formulabar)
		{
			reportOptions.Clear();
			reportOptions.Add("currency", Identifier.FdsCurrencyId(_settings.currency));
			return true;
		}

		public bool Save(ref ReportOpt reportOpt)
		{
			// Any other ReportOpt type is rejected with false and left untouched.
			if (!(reportOpt is OptMinibase))
				return false;
			
			OptMinibase optMinibase = reportOpt as OptMinibase;

			optMinibase.LsRow.Clear();
			
			for (int index = 0; index < LsIdentifiers.Count; index++)
			{
				MERIdentifier merId = LsIdentifiers[index];
				// Placeholders are not persisted; real rows are added as the same MERIdentifier
				// instances, not copies.
				if (IsDummy(merId))
					continue;
				optMinibase.LsRow.Add(merId);
			}
			
			FillOptLsColumns(optMinibase);
			optMinibase.settings = _settings;
			
			return true;
		}

		public OptMinibase OptMinibase() { return reportOpt as OptMinibase; }

		/// <summary>
		/// For example, when transposed the column axis shows identifiers, so it needs 24 entries.
		/// </summary>
		private int ColumnsCountMin() { return settings.transposed ? minIdentifiers : minFormulas; }


		/// <summary>
		/// Rebuilds LsColumns from the persisted columns. Hard-coded formulas are dropped except
		/// "Ticker", which becomes the shared tickerColumn, and eUndefined placeholders fill the
		/// rest: 5 formulas in a non-transposed grid get 7 placeholders, making 12.
		/// </summary>
		public bool FillLsColumns()
		{
			LsColumns.Clear();
			foreach ( Formula f in OptMinibase().LsColumn)
			{
				if (f.type != Formula.eFormulatype.eHardCoded)
				{
					LsColumns.Add(f);
				}
				else if (f.formula == "Ticker")
				{
					LsColumns.Add(QuickReportUI.OptMinibase.tickerColumn);
				}
			}
			int padding = ColumnsCountMin() - LsColumns.Count;
			for(int col = 0 ; col < padding ; col++)
			{
				LsColumns.Add(new Formula() { type = Formula.eFormulatype.eUndefined, label = " " });
			}
			// Expand grid horizontaly if list too long
			if (settings.transposed)
				LsLinesMaxIndex = OptMinibase().LsColumn.Count - 1;
			else
				LsColumnsMaxIndex = OptMinibase().LsColumn.Count - 1;
			return true;
		}
		private bool FillOptLsColumns(OptMinibase optMinibase)
		{
			optMinibase.LsColumn.Clear();
			foreach (Formula f in LsColumns)
			{
				// Padding is recognised only by its eUndefined type, so real formulas must never
				// carry that type.
				if (f.type == Formula.eFormulatype.eUndefined)	//skip padding dummy
				{
					continue;
				}
				else
				{
					optMinibase.LsColumn.Add(f);
				}
			}
			return true;
		}
		/// <summary>
		/// The write must come first: FillLsColumns clears LsColumns and reloads from OptMinibase,
		/// so unsaved edits would otherwise be lost.
		/// </summary>
		public bool RefreshLsColumns()
		{
			FillOptLsColumns(OptMinibase());
			return FillLsColumns();
		}

		private bool IsDummy(Identifier id)
		{
			return (id != null && id.id != null && id.id.StartsWith(dummyID));
		}

		private int LinesCountMin()
		{
			return (settings.transposed ? minFormulas : minIdentifiers);
		}
		/// <summary>
		/// Appends placeholders, each id numbered by its list position, until the minimum is
		/// reached. endIndex steps back over trailing placeholders but stops at 0, and an empty
		/// list gives -1. For example, 3 real rows in a non-transposed grid add dummy3 to dummy23
		/// and set LsLinesMaxIndex to 2.
		/// </summary>
		public bool PadLsIdentifiers()
		{
			int identifiersEnd = LsIdentifiers.Count;
			int endIndex = identifiersEnd - 1;
			while (endIndex > 0 && IsDummy(LsIdentifiers[endIndex]))
				--endIndex; // Select last real line, not dummy
			for (int index = identifiersEnd; index < LinesCountMin(); index++)
			{
				LsIdentifiers.Add(new MERIdentifier()
				{
					id = dummyID + index.ToString(),
					name = " "
				});
			}
			// Expand grid horizontaly if list too long
			if (settings.transposed)
				LsColumnsMaxIndex = endIndex;
			else
				LsLinesMaxIndex = endIndex;
			return true;
		}
		/// <summary>
		/// Reads whichever axis currently shows identifiers.
		/// </summary>
		private int LsIdentifiersMaxIndex()
		{
			if (settings.transposed)
				return LsColumnsMaxIndex;
			return LsLinesMaxIndex;
		}

#region ViewModel methods
		public override void OnUniniDlg()
		{
			// Rows and columns are written back only when the dialog is valid.
			if (bIsValid)
				Save(ref reportOpt);
		}
		public eFQLMode eMode
		{
			get { return settings.fqlMode; }
			set
			{
				// OnFqlModeChange still sees the old mode in settings because the assignment
				// follows.
				OnFqlModeChange(settings.fqlMode, value);
				settings.fqlMode = value;
				OnPropertyChanged("eMode");
			}
		}
		public int LsColumnsMaxIndex
		{
			get { return _lsColumnsMaxIndex; }
			set
			{
				_lsColumnsMaxIndex = value;
				OnPropertyChanged("lsColumnsMaxIndex");
			}
		}
		public int LsLinesMaxIndex
		{
			get { return _lsLinesMaxIndex; }
			set
			{
				_lsLinesMaxIndex = value;
				OnPropertyChanged("lsLinesMaxIndex");
			}
		}
		public ObservableCollection<Formula> LsColumns
		{
			get { return _ls_columns; }
		}
		public ObservableCollection<MERIdentifier> LsIdentifiers
		{
			get { return _ls_identifiers; }
			set { _ls_identifiers = value; }
		}
		/// <summary>
		/// Any position out of range, including -1 and Count, appends instead of inserting.
		/// </summary>
		private void SafeInsertIdentifier(int insertionPoint, MERIdentifier identifier)
		{
			if ((insertionPoint < 0) || (insertionPoint >= LsIdentifiers.Count))
				LsIdentifiers.Add(identifier);
			else
				LsIdentifiers.Insert(insertionPoint, identifier);
		}
		private bool IsEmptyLine(MERIdentifier identifier) { return identifier.IsEqual(emptyLine);  }
		#endregion ViewModel methods

		#region references methods
		/// <summary>
		/// An invalid id clears the rows and switches to a fixed list while keeping idRef as the
		/// source. Otherwise constituents are fetched as of the saved date, and Fetch can replace
		/// idRef through ref.
		/// </summary>
		internal void SetReference(Identifier idRef, MER_dialog mer_dialog)
		{
			if (!Identifier.IsValid(idRef))
			{
				LsIdentifiers.Clear();
				settings.basedOn.source = idRef;
				settings.basedOn.type = MERBasedOnType.eFixed;
				PadLsIdentifiers();
				SetTitle(idRef, mer_dialog);
				return;
			}

			Identifier oldIdRef = settings.basedOn.source;
			bool bSameReference = idRef.IsEqual(oldIdRef);

			OptMinibase.Settings.BasedOn savedBasedOn = new OptMinibase.Settings.BasedOn();
			savedBasedOn.Copy(settings.basedOn);
			savedBasedOn.type = MERBasedOnType.eAsOfDate;
			savedBasedOn.source = idRef;

			RemoteFctParams rmtFctParams = new RemoteFctParams(OptMinibase().usefuelservice);
			List<Identifier> ls_new = Constituents.Fetch( ref idRef, savedBasedOn.asOf, settings.useHistoricalConstituents, rmtFctParams);
			savedBasedOn.source = idRef;	//keep description for delayed error treatment
			// With no constituents, the rows are dropped only when the new source equals the
			// current one under ==; otherwise the list and settings stay as they were.
			if (ls_new == null || ls_new.Count == 0)
			{
				// Do not revert because we are going to drop it all
				if (savedBasedOn.source == settings.basedOn.source)
				{
					settings.basedOn.source = null;
					settings.basedOn.type = MERBasedOnType.eFixed;
					LsIdentifiers.Clear();
					PadLsIdentifiers();
					SetTitle(null, mer_dialog);
				}
				return;
			}

			// Columns relative to the old reference are renamed before the source switches.
			AdaptColumnsReference(settings.basedOn.source, savedBasedOn.source);
			settings.basedOn.type = savedBasedOn.type;
			settings.basedOn.source = savedBasedOn.source;
			SetTitle(idRef, mer_dialog);
			//sort to optimize insertion: don't insert constituents already in list
			Identifier.CompareIdOnly cmp = new Identifier.CompareIdOnly();
			int basedOnColPos = -1;
			int prevPos = -1;
			List<Identifier> sorted_ls_new = new List<Identifier>(ls_new);
			sorted_ls_new.Sort(cmp);
			
			// Remove old items that are either not in new list OR are index
			// Do it starting from the last line, so that we insert the new set, before we reach index lines (that we want to keep)
			for(int currPos = LsIdentifiers.Count - 1; currPos >= 0; --currPos)
			{
				// Placeholders are removed here and padding is redone at the end.
				if (IsDummy(LsIdentifiers[currPos]))
				{
					LsIdentifiers.RemoveAt(currPos);
					continue;
				}

				bool isEmptyLine = IsEmptyLine(LsIdentifiers[currPos]);
				bool isBasedOnItem = LsIdentifiers[currPos].IsEqual(oldIdRef);
				bool isIndexItem = LsIdentifiers[currPos].isindex; 
				if (basedOnColPos < 0 && isBasedOnItem)
					basedOnColPos = currPos;
				
				// Because the walk runs from the end, the first match is the highest real,
				// non-index row, and new constituents go after it.
				if(prevPos < 0 && !isEmptyLine && !isIndexItem)
					prevPos = currPos;

				// Index rows, blank lines and rows already among the constituents stay; their
				// matches leave ls_new, so only missing constituents are inserted.
				if (isIndexItem || isEmptyLine || sorted_ls_new.BinarySearch(LsIdentifiers[currPos], cmp) >= 0)
				{
					// Already in list: don't insert it again
					if (!isIndexItem)
					{
						string currId = LsIdentifiers[currPos].id;
						ls_new.Remove(ls_new.Find(newId => newId.id == currId));
					}
					continue;
				}

				// Each removal below a recorded position shifts it down by one, hence the
				// decrements.
				LsIdentifiers.RemoveAt(currPos);
				// Reduce size of LsIdentifiers (because we are removing lines)
				// If this was the basedOn index, correct the basadOnColPos before we insert the basedOn line
				if (!isBasedOnItem)
					basedOnColPos--;
				prevPos--;
			}

			//update position of basedon item with new id
			if (basedOnColPos >= 0)
				LsIdentifiers[basedOnColPos] = new MERIdentifier(idRef, true);
			
			foreach (Identifier id in ls_new)
			{
				// If no real row remained, prevPos starts at -1 and insertion begins at 0.
				SafeInsertIdentifier(++prevPos, new MERIdentifier(id, false));
			}

			// LsIdentifiers does not have Index
			// Insert the basedOn item at the end
			if (basedOnColPos < 0 && settings.showIndexLevel)
				InsertIndex(idRef, ++prevPos);

			PadLsIdentifiers();
		}
		/// <summary>
		/// The blank row goes one past insertionPoint and the index two past it, e.g. point 4 puts
		/// them at 5 and 6; a negative point makes both appends.
		/// </summary>
		private void InsertIndex(Identifier idRef, int insertionPoint)
		{
			SafeInsertIdentifier(insertionPoint < 0 ? insertionPoint : insertionPoint + 1, emptyLine);
			SafeInsertIdentifier(insertionPoint < 0 ? insertionPoint : insertionPoint + 2, new MERIdentifier(idRef, true));
		}
		/// <summary>
		/// Walking from the end, it strips placeholders and a trailing blank row, and records the
		/// index row and the last remaining row, stopping once both are known.
		/// </summary>
		internal void AdaptIndexLevel(Identifier idRef, MER_dialog mer_dialog)
		{
			//remove index from LsIdentifiers
			int idxIndex = -1;
			int pos = -1;
			for (int currPos = LsIdentifiers.Count - 1; currPos >= 0; currPos--)
			{
				if (IsDummy(LsIdentifiers[currPos]))
				{
					LsIdentifiers.RemoveAt(currPos);
				}
				else if (IsEmptyLine(LsIdentifiers[currPos]) && currPos == LsIdentifiers.Count - 1)
				{
					LsIdentifiers.RemoveAt(currPos); //remove blank line at the end of the line
				}
				else
				{
					if (idxIndex == -1 && LsIdentifiers[currPos].IsEqual(idRef))
					{
						idxIndex = currPos;
					}
					if (pos == -1)
						pos = currPos;	//if found previously, keep last position
					if (idxIndex != -1 && pos != -1)
						break;
				}
			}
			if (settings.showIndexLevel)
			{
				// The targets lie past the last recorded row, so SafeInsertIdentifier usually
				// appends.
				InsertIndex(idRef, pos + 1);
			}
			else if (idxIndex >= 0)
			{
				LsIdentifiers.RemoveAt(idxIndex);
				// The blank separator before a hidden index row goes with it.
				if (idxIndex > 0 && LsIdentifiers[idxIndex - 1].IsEqual(emptyLine))
				{
					LsIdentifiers.RemoveAt(idxIndex - 1);
				}
			}
			int selectedIdentifierIndex = LsIdentifiers.Count - 1;
			PadLsIdentifiers();
			SetSelectedIdentifierIndex(mer_dialog, selectedIdentifierIndex);
		}
		/// <summary>
		/// Constituents come from a fixed as-of value without historical membership and are
		/// appended through AddList.
		/// </summary>
		internal void AddReference(Identifier idRef, MER_dialog mer_dialog)
		{
      if (!Identifier.IsValid(idRef))
				return;
			RemoteFctParams rmtFctParams = new RemoteFctParams(OptMinibase().usefuelservice);
			List<Identifier> ls_new = Constituents.Fetch(ref idRef, new DateTime(2500, 12, 31), false, rmtFctParams);
			if (ls_new == null || ls_new.Count == 0)
			{
				return;
			}

			List<MERIdentifier> ls_merNew = new List<MERIdentifier>(ls_new.Count);
			foreach (Identifier id in ls_new)
			{
				ls_merNew.Add(new MERIdentifier(id, false));
			}
			AddList(ls_merNew, mer_dialog);
		}
		/// <summary>
		/// Only trailing placeholders are removed, the copies are appended, the last one is
		/// selected, and the list becomes fixed.
		/// </summary>
		internal void AddList(List<MERIdentifier> ls_idsToAdd, MER_dialog mer_dialog)
		{
			if (ls_idsToAdd == null || ls_idsToAdd.Count == 0)
				return;

			//remove dummy ids
			for (int index = LsIdentifiers.Count - 1; index >= 0; index--)
			{
				if (!IsDummy(LsIdentifiers[index]))
					break;
				LsIdentifiers.RemoveAt(index);
			}
			//Add items just after the last one first
			foreach (MERIdentifier idtoAdd in ls_idsToAdd)
			{
				SafeInsertIdentifier(-1, new MERIdentifier(idtoAdd));
			}

			int selectedIdentifierIndex = LsIdentifiers.Count - 1;

			settings.basedOn.type = MERBasedOnType.eFixed;
			PadLsIdentifiers();
			SetSelectedIdentifierIndex(mer_dialog, selectedIdentifierIndex);
		}
		/// <summary>
		/// The given instance is added itself, not a copy; adding an index row leaves the based-on
		/// type unchanged.
		/// </summary>
		internal void AddItem(MERIdentifier idRef, MER_dialog mer_dialog)
		{
			if (!Identifier.IsValid(idRef))
				return;

			//remove dummy ids
			for (int index = LsIdentifiers.Count - 1; index >= 0; index--)
			{
				if (!IsDummy(LsIdentifiers[index]))
					break;
				LsIdentifiers.RemoveAt(index);
			}
			SafeInsertIdentifier(-1, idRef);

			int selectedIdentifierIndex = LsIdentifiers.Count - 1;

			if (!idRef.isindex)
				settings.basedOn.type = MERBasedOnType.eFixed;

			PadLsIdentifiers();
			SetSelectedIdentifierIndex(mer_dialog, selectedIdentifierIndex);
		}
		/// <summary>
		/// Each column whose relativeTo is the old id takes the new id, and every occurrence of the
		/// old description in its label is swapped for the new description.
		/// </summary>
		private void AdaptColumnsReference(Identifier idRefOld, Identifier idRefNew)
		{
			if (idRefOld == null || idRefNew == null)
				return;
			if(idRefOld.id == idRefNew.id)
				return;

			bool bSomethingChanged = false;
			foreach (Formula formula in LsColumns)
			{
				if(formula.relativeTo == idRefOld.id)
				{
					formula.relativeTo = idRefNew.id;
					formula.label = formula.label.Replace(idRefOld.description, idRefNew.description);
					bSomethingChanged = true;
				}
			}
			if(bSomethingChanged)
				RefreshLsColumns();
		}
		#endregion references methods

		#region show identifier index
		private void SetSelectedIdentifierIndex(MER_dialog mer_dialog, int index)
		{
			// The identifiers sit in the columns list when transposed and in the lines list
			// otherwise.
			ListBox identifiersList = settings.transposed ? mer_dialog.merColumns : mer_dialog.merLines;
			identifiersList.SelectedIndex = index;
			identifiersList.ScrollIntoView(identifiersList.SelectedItem);
		}
		/// <summary>
		/// Delete-key handler for either identifier ListBox. Placeholders cannot be deleted, and
		/// removing a regular row makes the list fixed. Removing the based-on row while the index
		/// level shows turns that flag off, and the selection is then clamped to the new last real
		/// row.
		/// </summary>
		public void DeleteIdentifier(object source, KeyEventArgs e)
		{
			if (e.Key != Key.Delete)
				return;
			object obj = (source as ListBox).SelectedItem;
			if (!(obj is MERIdentifier))
				return;
			MERIdentifier identifier = (MERIdentifier) obj;
			int selectedIndex = (source as ListBox).SelectedIndex;
			if (IsDummy(identifier))
				return;
			if (!identifier.isindex && !IsEmptyLine(identifier))
			{
				settings.basedOn.type = MERBasedOnType.eFixed;
			}
			if (settings.showIndexLevel && identifier.IsEqual(settings.basedOn.source))
				settings.showIndexLevel = false;
			
			LsIdentifiers.RemoveAt(selectedIndex);
			PadLsIdentifiers();
			(source as ListBox).SelectedIndex = Math.Min(selectedIndex, LsIdentifiersMaxIndex());
			(source as ListBox).ScrollIntoView((source as ListBox).SelectedItem);
		}
		#endregion show identifier index

		#region FormulaBar interface
		bool FormulaBar.IFormulaBarViewModel.IsTransposed() { return settings.transposed; }
		string FormulaBar.IFormulaBarViewModel.GetOptKeyword() { return reportOpt.keyword; }
		/// <summary>
		/// Returns the persisted count, which excludes placeholders.
		/// </summary>
		int FormulaBar.IFormulaBarViewModel.GetOptLsColumnsCount() { return OptMinibase().LsColumn.Count; }
		void FormulaBar.IFormulaBarViewModel.InsertColumn(int index, Formula formula)
		{
			LsColumns.Insert(index, formula);
		}
		void FormulaBar.IFormulaBarViewModel.ModifyColumn(int index, Formula formula)
		{
			// A custom label survives the formula being replaced.
			if (LsColumns[index].IsCustomLabel)
				formula.label = LsColumns[index].label;
			LsColumns[index] = formula;
		}
		Formula FormulaBar.IFormulaBarViewModel.GetFormula(object o)
		{
			return o as Formula;
		}
		void FormulaBar.IFormulaBarViewModel.RemoveColumnAt(int index)
		{
			LsColumns.RemoveAt(index);
		}
		void FormulaBar.IFormulaBarViewModel.ClearLsColumns()
		{
			LsColumns.Clear();
			// In eEqualFDS the ticker column stays first after a clear.
			if(eMode == eFQLMode.eEqualFDS)
			{
				LsColumns.Add(QuickReportUI.OptMinibase.tickerColumn);
			}
		}
		void FormulaBar.IFormulaBarViewModel.RefreshLsColumns()
		{
			RefreshLsColumns();
		}
		#endregion FormulaBar interface

		#region full description
		public void SetRBBasedOnInfo(System.Windows.Controls.RadioButton rb)
		{
			// The font is sized in pixels to match the WPF font size for TextRenderer measurement.
			rbBasedOnWidth = (int)rb.ActualWidth;
			rbBasedOnFont = new Font(rb.FontFamily.ToString(), (float)rb.FontSize, System.Drawing.GraphicsUnit.Pixel);
		}
		/// <summary>
		/// Cuts at the last space and appends "..." until the text fits. Later passes cut at
		/// earlier spaces, and if no space is left before it fits, the result is empty with width
		/// 0.
		/// </summary>
		private void TrimByWord(string desc, int width, int maxwidth, ref string descOut, ref int widthOut)
		{
			while (width > maxwidth)
			{
				int index = desc.LastIndexOf(" ");
				if (index == -1)
					break;
				desc = desc.Substring(0, index) + "...";
				width = Forms.TextRenderer.MeasureText(desc, rbBasedOnFont).Width;
			}
			if (width > maxwidth)
			{
				descOut = "";
				widthOut = 0;
			}
			else
			{
				descOut = desc;
				widthOut = width;
			}
		}
		/// <summary>
		/// Binary search on the prefix length: incr halves each round and the length moves down
		/// when too wide, up otherwise. The last measured candidate and its width are returned.
		/// </summary>
		private void TrimByChar(string desc, int width, int maxwidth, ref string descOut, ref int widthOut)
		{
			int length = desc.Length;
			int incr = length;
			string str = "";
			while (incr > 0)
			{
				incr /= 2;
				str = desc.Substring(0, length) + "...";
				width = Forms.TextRenderer.MeasureText(str, rbBasedOnFont).Width;
				if (width > maxwidth)
					length -= incr;
				else
					length += incr;
			}
			descOut = str;
			widthOut = width;
		}
		private void FullDescriptionPropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			if (e.PropertyName != "fullDescription")
				return;

			// A fixed list, or one with no reference, shows a prompt instead.
			if (!settings.basedOn.hasReference || settings.basedOn.type == MERBasedOnType.eFixed)
			{
				fullDescription = "Please select an index";
				return;
			}

			string description = settings.basedOn.source.description;
			string asOfStr = "";
			if (settings.basedOn.source.properties != null && settings.basedOn.source.properties.ContainsKey("hasHistory"))
				asOfStr = (bool)settings.basedOn.source.properties["hasHistory"] ? " as of" : "";

			int descWidth = Forms.TextRenderer.MeasureText(description, rbBasedOnFont).Width;
			int textWidth = Forms.TextRenderer.MeasureText("Based on ''" + asOfStr, rbBasedOnFont).Width;
			// For example, a 300-pixel button with 100-pixel fixed text leaves 180 pixels for the
			// description.
			int maxdescWidth = rbBasedOnWidth - textWidth - 20; // 16 for the icon + 4 space margin

			if (descWidth > maxdescWidth)
			{
				// Trim it.
				// Method 1: trim at word boundary
				string desc1 = "";
				int pix1 = 0;
				TrimByWord(description, descWidth, maxdescWidth, ref desc1, ref pix1);
				// Method 2: trim at char boundary
				string desc2 = "";
				int pix2 = 0;
				TrimByChar(description, descWidth, maxdescWidth, ref desc2, ref pix2);
				// Pick the widest of the two results.
				if (pix1 > pix2)
					description = desc1;
				else
					description = desc2;
			}

			fullDescription = "Based on '" + description + "'" + asOfStr;
		}

		public string fullDescription
		{
			get
			{
				// Null reads as empty for binding.
				return (_fullDescription == null) ? "" : _fullDescription;
			}
			set
			{
				_fullDescription = value;
				OnPropertyChanged("fullDescription");
			}
		}
		#endregion full description

		#region title
		private void SetTitle(Identifier idRef, MER_dialog mer_dialog)
		{
			string title = "Multiple Entities Report";
			// The index description is appended only for a valid identifier.
			if (Identifier.IsValid(idRef))
				title = title + " on " + idRef.description;
			mer_dialog.Title = title;
		}
		#endregion title
	}
	#region class converter
	/// <summary>
	/// Convert is true when the bound type equals the parameter; ConvertBack returns the parameter
	/// for a checked button and null otherwise.
	/// </summary>
	class BasedOnToBoolConverter : IValueConverter
	{
		public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
		{
			return (value as MERBasedOnType?) == (parameter as MERBasedOnType?);
		}
		public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
		{
			if (System.Convert.ToBoolean(value))
				return parameter;
			return null;
		}
	}
	#endregion class converter
}
