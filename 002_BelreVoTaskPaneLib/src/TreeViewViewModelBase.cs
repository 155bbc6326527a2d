/*
 * View model for one node of a WPF tree. Each node keeps its children in an observable collection,
 * adds itself to its parent's children when constructed, and tracks expanded and selected state
 * with change notification. The expand-all, collapse-all and copy-all commands work on the subtree
 * and log usage events named from the subclass's UsageLogPrefix. Two constructors read the
 * starting expanded state from a getter and keep a setter that each bulk expand or collapse calls.
 * Disposing a node disposes its children before the base cleanup.
 */
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;

namespace BelreVo.TaskPane.Lib
{
	public abstract class TreeViewViewModelBase : ViewModelBase
	{
		#region Fields

		private TreeViewViewModelBase _parent;

		private bool _isExpanded;
		private bool _isSelected;

		private ICommand _collapseAll;
		private ICommand _expandAll;
		private ICommand _copyAll;

		#endregion

		#region Properties

		/// <summary>
		/// Put in front of every usage event name; for example, prefix "ConcreteTree" plus an
		/// expand gives "ConcreteTreeExpandOne".
		/// </summary>
		protected abstract string UsageLogPrefix { get; }

		#endregion

		#region Constructors
		
		protected TreeViewViewModelBase(bool isExpanded)
		{
			Initialize(isExpanded, null, null);
		}

		protected TreeViewViewModelBase(TreeViewViewModelBase parent, bool isExpanded)
		{
			Initialize(isExpanded, parent, null);
		}

		protected TreeViewViewModelBase(Func<bool> getExpandCollapseAll, Action<bool> setExpandCollapseAll)
		{
			// The getter is read once here, so later changes to the stored setting do not reach
			// existing nodes.
			Initialize(getExpandCollapseAll.Invoke(), null, setExpandCollapseAll);
		}

		protected TreeViewViewModelBase(TreeViewViewModelBase parent, Func<bool> getExpandCollapseAll, Action<bool> setExpandCollapseAll)
		{
			Initialize(getExpandCollapseAll.Invoke(), parent, setExpandCollapseAll);
		}

		#endregion

		#region Public Members

		public ObservableCollection<TreeViewViewModelBase> Children { get; protected set; }

		public bool HasChildren { get { return Children.Count > 0; } }

		public TreeViewViewModelBase Parent
		{
			get { return _parent; }
			private set
			{
				_parent = value;
				// The parent's Children is never null here, because Initialize creates Children on
				// every node before it sets Parent.
				if (_parent != null)
					_parent.Children.Add(this);
			}
		}

		public bool IsSelected
		{
			get { return _isSelected; }
			set
			{
				if (_isSelected == value)
					return;
				_isSelected = value;
				OnPropertyChanged(nameof(IsSelected));
			}
		}

		public bool IsExpanded
		{
			get { return _isExpanded; }
			set
			{
				if (_isExpanded == value)
					return;
				_isExpanded = value;
				OnPropertyChanged(nameof(IsExpanded));

				// Logged only on a real change, because of the early return above.
				TPLogger.LogSidebarEvent(_isExpanded ? UsageLogPrefix + "ExpandOne" : UsageLogPrefix + "CollapseOne");
			}
		}

		/// <summary>
		/// Uses the same field and raises IsExpanded, so the view updates but no usage event is
		/// logged; the bulk operations and construction use this path.
		/// </summary>
		public bool IsExpandedWithNoUsageLogging
		{
			get { return _isExpanded; }
			set
			{
				if (_isExpanded == value) return;
				_isExpanded = value;
				OnPropertyChanged(nameof(IsExpanded));
			}
		}

		public virtual bool CanExpandCollapseAll
		{
			get
			{
				// True only when some direct child has children of its own, so a node whose
				// children are all leaves returns false.
				return Children.Any(child => child.Children.Count > 0);
			}
		}

		public virtual bool CanCopyAll
		{
			get { return false; }
		}

		public ICommand ExpandAll
		{
			get
			{
				// Created once and cached. A single usage event covers the whole subtree, and
				// errors are logged rather than thrown.
				return _expandAll = _expandAll ?? new RelayCommand(delegate(object o)
					{
						try
						{
							ExpandOrCollapseAll(true);
							TPLogger.LogSidebarEvent(UsageLogPrefix + "ExpandAll");
						}
						catch (Exception e) { TPLogger.Error(e); }
					});
			}
		}

		public ICommand CollapseAll
		{
			get
			{
				return _collapseAll = _collapseAll ?? new RelayCommand(delegate(object o)
					{
						try
						{
							ExpandOrCollapseAll(false);
							TPLogger.LogSidebarEvent(UsageLogPrefix + "CollapseAll");
						}
						catch (Exception e) { TPLogger.Error(e); }
					});
			}
		}

		public ICommand CopyAll
		{
			get
			{
				return _copyAll = _copyAll ?? new RelayCommand(delegate(object o)
					{
						try
						{
							CopyAllImpl();
							TPLogger.LogSidebarEvent(UsageLogPrefix + "CopyAll");
						}
						catch (Exception e) { TPLogger.Error(e); }
					});
			}
		}

		public void SelectOrDeselectAll(bool isSelected)
		{
			IsSelected = isSelected;
			foreach (var child in Children)
				child.SelectOrDeselectAll(isSelected);
		}

		protected virtual void CopyAllImpl() { }

		#endregion

		#region Private Members

		private Action<bool> SetExpandCollapseAllSetting { get; set; }

		private void ExpandOrCollapseAll(bool isExpanded)
		{
			IsExpandedWithNoUsageLogging = isExpanded;
			foreach (var child in Children)
				child.ExpandOrCollapseAll(isExpanded);
			// Runs on each node in the subtree that has a setter, after that node's children, so
			// the setting may be written several times per command.
			if (SetExpandCollapseAllSetting != null)
				SetExpandCollapseAllSetting.Invoke(isExpanded);
		}

		private void Initialize(bool isExpanded, TreeViewViewModelBase parent, Action<bool> setExpandCollapseAll)
		{
			Children = new ObservableCollection<TreeViewViewModelBase>();
			// Uses the non-logging setter so that building a tree writes no usage events.
			IsExpandedWithNoUsageLogging = isExpanded;
			Parent = parent;
			SetExpandCollapseAllSetting = setExpandCollapseAll;
		}

		protected override void OnDispose()
		{
			if (HasChildren)
			{
				foreach (var child in Children)
					child.Dispose();
			}
			base.OnDispose();
		}

		#endregion
	}
}
