/*
 * Turns a flat list of audit-control secondary items into a two-level tree for the detail pane.
 * Header items open expander groups, and every other item becomes a link under the most recent
 * group. Link items open their URL through ServiceManager.Syvarel when their command runs. Both
 * node types give TreeViewViewModelBase a getter and setter for a persisted expand-all setting
 * under the key DetailAuditLowerTreeViewExpandAll, which defaults to true.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Input;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
	//Used for the Audit Control Header --> Audit Control Items
	public class AuditControlLowerTreeViewExpanderItem : TreeViewViewModelBase
	{
		/// <summary>
		/// Persisted expand-all flag, default true. The link item class declares its own instance
		/// with the same key and store.
		/// </summary>
		static readonly BoolSetting AuditLowerTreeViewExpandAll =
			new BoolSetting("DetailAuditLowerTreeViewExpandAll", true, SettingStoreType.BelreVo);

		public AuditControlLowerTreeViewExpanderItem(string header) :
			base(null, () => AuditLowerTreeViewExpandCollapseAll, value => AuditLowerTreeViewExpandCollapseAll = value)
		{
			Header = header;
		}

		public string Header { get; private set; }

		public static bool AuditLowerTreeViewExpandCollapseAll
		{
			get { return AuditLowerTreeViewExpandAll.Value; }
			set { AuditLowerTreeViewExpandAll.Value = value; }
		}

		protected override string UsageLogPrefix
		{
			get
			{
				return "DetailAuditControlListItem";
			}
		}

	}

	public class AuditControlLowerTreeViewLinkItem : TreeViewViewModelBase
	{
		static readonly BoolSetting AuditLowerTreeViewExpandAll =
			new BoolSetting("DetailAuditLowerTreeViewExpandAll", true, SettingStoreType.BelreVo);

		private readonly string _link;

		ICommand _urlCommand;

		public AuditControlLowerTreeViewLinkItem(string title, string link)
			: base(null, () => AuditLowerTreeViewExpandCollapseAll, value => AuditLowerTreeViewExpandCollapseAll = value)
		{
			Title = title;
			_link = link;
		}

		public string Title { get; set; }

		public ICommand UrlCommand
		{
			// Created on first access and reused for the life of the item.
			get { return _urlCommand ?? (_urlCommand = new RelayCommand(o => LaunchUrl())); }
		}

		private void LaunchUrl()
		{
			try
			{
				// A null or empty link does nothing. Any exception from opening it is logged
				// rather than passed back to the command.
				if (!string.IsNullOrEmpty(_link))
				{
					ServiceManager.Syvarel(_link);
				}
			}
			catch (Exception e)
			{
				TPLogger.Error(e);
			}
		}

		public static bool AuditLowerTreeViewExpandCollapseAll
		{
			get { return AuditLowerTreeViewExpandAll.Value; }
			set { AuditLowerTreeViewExpandAll.Value = value; }
		}

		protected override string UsageLogPrefix
		{
			get
			{
				return "DetailAuditControlListItem";
			}
		}
	}

	public class AuditControlLowerTreeViewViewModel
	{
		/// <summary>
		/// items must not be null, or the foreach throws.
		/// </summary>
		public AuditControlLowerTreeViewViewModel(List<BelreVo.TaskPane.FuelService.Models.AuditControlSecondaryItem> items)
		{
			Children = new ObservableCollection<AuditControlLowerTreeViewExpanderItem>();

			foreach (var item in items)
			{
				// A header with null or empty text is not treated as a header, so it becomes a
				// blank link under the current group. For example, [header "A", x, header "", y]
				// yields one group "A" holding x, a blank link and y.
				if (item.IsHeader && !string.IsNullOrEmpty(item.Text))
				{
					// Create new Expander Node for each Header
					Children.Add(new AuditControlLowerTreeViewExpanderItem(item.Text));
				}
				else
				{
					// if children don't have any header then use parent item as an Expander and name it blank.
					if (Children.Count == 0)
					{
						// This blank group is created at most once, and only when items come
						// before any header.
						Children.Add(new AuditControlLowerTreeViewExpanderItem(""));
					}

					// Append the source is child based on header
					Children[Children.Count-1].Children.Add(new AuditControlLowerTreeViewLinkItem(item.Text, item.Url));
				}
			}
		}

		public ObservableCollection<AuditControlLowerTreeViewExpanderItem> Children { get; set; }
	}
}
