/*
 * Wraps a ChartCompanyInfo for data binding. It exposes its fields as read-only properties and
 * offers a command that opens the InfoSyvarel link and logs the launch. Child entries are wrapped
 * once in the constructor, and later changes to the source list are not reflected.
 */
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.Windows.Input;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    public class ChartCompanyInfoViewModel : ViewModelBase
    {
        private ChartCompanyInfo _chartCompanyInfo;
        public List<CompanyInfoChildViewModel> Children { get; set; }

        public ChartCompanyInfoViewModel(ChartCompanyInfo companyInfo)
        {
            _chartCompanyInfo = companyInfo;
            Children = new List<CompanyInfoChildViewModel>();

            // With null children the list stays empty rather than null, so bindings always get a
            // list.
            if (companyInfo.Children != null)
            {
                foreach (var child in companyInfo.Children)
                {
                    var childViewModel = new CompanyInfoChildViewModel(child);
                    Children.Add(childViewModel);
                }
            }
        }

        public int CompanyColor
        {
            get { return _chartCompanyInfo.CompanyColor; }
        }
        public string Symbol
        {
            get { return _chartCompanyInfo.Symbol; }
        }
        public string Name
        {
            get { return _chartCompanyInfo.Name; }
        }
        public string InfoSyvarel
        {
            get { return _chartCompanyInfo.InfoSyvarel; }
        }
        public string Label
        {
            get { return _chartCompanyInfo.Label; }
        }
        public string Reference
        {
            get { return _chartCompanyInfo.Reference; }
        }

        private ICommand _launchCompanyInfoCommand;

        public ICommand LaunchCompanyInfoCommand
        {
            get
            {
                // The command is created on first access and cached, so bindings share one
                // instance.
                return _launchCompanyInfoCommand ?? (_launchCompanyInfoCommand = new RelayCommand(o =>
                    {
                        LaunchCompanyInfo();
                    }));
            }
        }

        private void LaunchCompanyInfo()
        {
            try
            {
                // An empty link does nothing. Errors from opening or logging are logged instead of
                // being thrown to the binding.
                if (!string.IsNullOrEmpty(this.InfoSyvarel))
                {
                    ServiceManager.Syvarel(this.InfoSyvarel);
                    TPLogger.LogSidebarEvent("ChartCompanyInfoLaunched");
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
    }
}
