namespace BelreVo.TaskPane.Panes.Insert
{
	using System;
	using BelreVo.TaskPane.Lib;
	using BelreVo.TaskPane.Lib.Word;
	using BelreVo.TaskPane.Panes.Insert.ViewModels;

	/// <summary>
	/// Standard outputter to output to a word document
	/// </summary>
	public abstract class WordFormulaOutputterBase : OutputterBase
	{
		/// <summary>
		/// Gets a value indicating whether this instance is reset required.
		/// </summary>
		/// <value>
		/// <c>true</c> if this instance is reset required; otherwise, <c>false</c>.
		/// </value>
		public abstract bool IsResetRequired { get; }

		protected abstract bool DoOutput(WordOutputText wordOutputText);

		/// <summary>
		/// Initializes a new instance of the <see cref="WordFormulaOutputter"/> class.
		/// </summary>
		public WordFormulaOutputterBase(InsertControlViewModelBase vm)
			: base(vm, (IOutputGenerator)vm.Options.Mode, new FormulaOutputUsageLogger("FormulaInserted", vm))
		{
		}

		protected IWordOutputGenerator WordOutputGenerator
		{
			get { return _outputGenerator as IWordOutputGenerator; }
		}

		/// <summary>
		/// Determines whether Word is ready to insert.
		/// </summary>
		/// <param name="isPreviewCleared">True if we are called post clear.</param>
		/// <returns>True if the current word app is available</returns>
		protected virtual bool IsWordReadyForInsert(bool isPreviewCleared)
		{
			if (!Globals.OfficeApplication.AppIsValid())
			{
				return false;
			}

			return true;
		}

		/// <summary>
		/// Performs all the work of doing the outputting
		/// </summary>
		/// <returns>True if the output was successful</returns>
		public override bool Execute()
		{
			// Order matters. Readiness is checked, pending events are flushed, validation and
			// generation run, the preview is cleared, and Word is checked again before writing.
			try
			{
				if (!IsWordReadyForInsert(false))
				{
					return false;
				}

				// Flushing makes validation and generation see the latest edits in the panel.
				_vm.FlushPendingEvents();

				string message;
				if (!WordOutputGenerator.CanOutput(_vm.IdentifierListViewModel, _vm.FormulaWorkspaceViewModel, out message))
				{
					DisplayFailureMessage(message);
					return false;
				}

				var wordOutputText = WordOutputGenerator.GenerateWordOutput(_vm.IdentifierListViewModel, _vm.FormulaWorkspaceViewModel, _vm.Options);
				if (wordOutputText == null)
				{
					return false;
				}

				// The preview is cleared before writing so that highlight formatting never ends up
				// in the document.
				_vm.ClearPreview();

				// Clearing the preview can change the application state, so Word readiness is
				// checked a second time.
				if (!IsWordReadyForInsert(true))
				{
					return false;
				}

				using (new SidebarFocusSuspender())
				{
					if (DoOutput(wordOutputText))
					{
						_outputUsageLogger.LogUsage();
                        
						// Only a fresh insert resets the workspace; a replace keeps the formula so
						// the user can keep editing it.
						if (IsResetRequired)
						{
							_vm.FormulaListViewModel.DeselectAllFormulas();

							// does not set the mode
							_vm.FormulaWorkspaceViewModel.ResetToPlaceholder();
						}
					}
				}

				// Return focus to the panel. Needs to happen after SidebarFocusSuspender has been released.
				Globals.PaneManager.GiveFocus();
				return true;
			}
			catch (OutputException eipe)
			{
				DisplayFailureMessage(eipe.Message);
				return false;
			}
			catch (Exception e)
			{
				DisplayFailureMessage();
				TPLogger.Error(e);
				return false;
			}
		}
	}

	public class WordFormulaOutputter : WordFormulaOutputterBase
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="WordFormulaOutputter"/> class.
		/// </summary>
		public WordFormulaOutputter(InsertControlViewModelBase vm)
			: base(vm)
		{
		}

		public override bool IsResetRequired
		{
			get { return true; }
		}

		protected override bool DoOutput(WordOutputText wordOutputText)
		{
			return wordOutputText.OutputToWord();
		}
	}

	/// <summary>
	/// Replaces the existing field found by _guid instead of inserting a new one.
	/// </summary>
	public class WordFormulaReplacer : WordFormulaOutputterBase
	{
		private readonly string _guid;

		/// <summary>
		/// Initializes a new instance of the <see cref="WordFormulaReplacer"/> class.
		/// </summary>
		public WordFormulaReplacer(InsertControlViewModelBase vm, string guid)
			: base(vm)
		{
			_guid = guid;
		}

		public override bool IsResetRequired
		{
			get { return false; }
		}

		protected override bool DoOutput(WordOutputText wordPointOutputText)
		{
			return wordPointOutputText.ReplaceInWord(_guid);
		}
	}
}
