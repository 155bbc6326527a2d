/*
 * Context menu for one selected entity that adds a menu item for each report class the mapping
 * provides. Each item is enabled only when that report supports the entity's category and handle
 * type. The items and a trailing separator are inserted in order at the position of
 * DummyStyleReportMenuItem, which moves it and everything after it down. Nothing is inserted when
 * no class is provided or the placeholder is missing.
 */
namespace BelreVo.TaskPane.Panes.OutlookMain.Controls {
	using System.Collections.Generic;
	using System.Windows;
	using System.Windows.Controls;

	using BelreVo.TaskPane.Panes.OutlookMain.Models;
	using BelreVo.TaskPane.Panes.OutlookMain.ViewModels;

	public partial class EntityItemMenu : ContextMenu {
		public EntityItemMenu(EntityItemMenuViewModel entityItemMenuViewModel) {
			InitializeComponent();
			DataContext = entityItemMenuViewModel;
			CreateReportMenuItems();
		}

		private void CreateReportMenuItems() {
			var viewModel = (EntityItemMenuViewModel)DataContext;
			var menuStyle = DummyStyleReportMenuItem.Style;
			IList<MenuItem> reportMenuItems = new List<MenuItem>();

			ReportStateMapping mapping = viewModel.EntityReportStateMapping;
			ReportsSupportedFlags supportFlags =
				mapping.GetReportSupportFlags(
					new ReportSupportedKeys(viewModel.SelectedEntity.Category, viewModel.HandleType));

			// The items follow the order of ReportClassNames. For example, three provided classes
			// inserted at index 2 land at 2, 3 and 4, and the separator goes at 5.
			foreach (string reportClassName in mapping.ReportClassNames) {
				if (mapping.ReportClassProvided(reportClassName)) {
					var reportClass = mapping.GetReportClass(reportClassName);
					var item = new MenuItem {
						Header = reportClass.MenuTitle,
						IsEnabled = supportFlags.IsSupported(reportClassName),
						Command = viewModel.FetchReportEnableCommand(reportClassName),
						Style = menuStyle
					};

					reportMenuItems.Add(item);
				}
			}

			// Modify in-place
			if (reportMenuItems.Count <= 0) {
				return;
			}

			int pos = Items.IndexOf(DummyStyleReportMenuItem);
			if (pos < 0) {
				return;
			}

			foreach (MenuItem item in reportMenuItems) {
				Items.Insert(pos, item);
				pos++;
			}

			Items.Insert(pos, new Separator());
		}
	}
}
