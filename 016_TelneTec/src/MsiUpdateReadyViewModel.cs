/*
 * Drives the page that installs a downloaded MSI once the listed programs are closed. From
 * construction on, a thread-pool loop refreshes the BelreVoPrograms list every five seconds. The
 * install command refreshes the list again. If nothing is running, it stops the loop, stops the
 * background helpers, starts msiexec and shuts the application down. Otherwise it counts the
 * attempt, and after the third blocked attempt CanShowKillCommand turns true so the kill command
 * can be offered.
 */
using BelreVo.Utilities.Atlas;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using System;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Threading;
using System.Windows;
using System.Windows.Input;
using RelayCommand = GalaSoft.MvvmLight.Command.RelayCommand;
using ViewModelBase = GalaSoft.MvvmLight.ViewModelBase;

namespace TelneTec
{
    public class MsiUpdateReadyViewModel : ViewModelBase
    {
        #region Private Data Members

        private RelayCommand<ApplicationViewModel> _installCommand;
        private RelayCommand _killCommand;
        private ObservableCollection<BelreVoProgram> _fdsProcs;

        private readonly string _msiPath;
        private int _numTimesInstallClicked;
        private readonly object _processesLock;
        /// <summary>
        /// Volatile, so the polling thread sees the install command's stop request rather than a
        /// cached value.
        /// </summary>
        private volatile bool _refreshProcesses;

        #endregion

        #region Constructors

        public MsiUpdateReadyViewModel(string msiPath)
        {
            _installCommand = new RelayCommand<ApplicationViewModel>(ExecuteInstallCommand);
            _killCommand = new RelayCommand(ExecuteKillCommand);
            _msiPath = msiPath;
            _numTimesInstallClicked = 0;
            _processesLock = new object();

            ThreadPool.QueueUserWorkItem(CheckProcessStatus);
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Each pass assigns a new collection instead of editing the one the UI holds, and the
        /// polling thread makes no other change to the list.
        /// </summary>
        private void CheckProcessStatus(object threadContext)
        {
            _refreshProcesses = true;
            while (_refreshProcesses)
            {
                RefreshBelreVoPrograms();
                Thread.Sleep(5000);
            }
        }

        private void ExecuteInstallCommand(ApplicationViewModel x)
        {
            RefreshBelreVoPrograms();
            
            if (BelreVoPrograms.Count == 0)
            {
                _refreshProcesses = false;
                BackgroundBelreVoProgram.KillAllBackgroundProcesses();
                RunInstaller(_msiPath);
                Application.Current.Shutdown();
            }
            else
            {
                // For example, three clicks while a listed program is open bring the count to 3,
                // and CanShowKillCommand then reads true; the notification is raised on every
                // blocked click.
                _numTimesInstallClicked += 1;
                this.RaisePropertyChanged("CanShowKillCommand");
            }
        }

        private void ExecuteKillCommand()
        {
            BelreVoProgram.KillBelreVoPrograms();
            // Empties the current list at once; the next poll or install click rebuilds it from
            // whatever processes are still running.
            BelreVoPrograms.Clear();
        }

        private void RunInstaller(string msiPath)
        {
            // Quotes are stripped from the path so it can be wrapped in a single pair of quotes,
            // and a null path becomes an empty one. /i installs the package and /qr uses the
            // reduced UI.
            string args = string.Format("/i \"{0}\" /qr", (msiPath ?? string.Empty).Replace("\"", string.Empty));
            int permachine = RegistryHelper.GetRegistryIntSetting("Setup", "PerMachineInstall", 0);
            if (permachine == 1)
                args += " ALLUSERS=1";
            ProcessStartInfo psi = new ProcessStartInfo("msiexec.exe", args);
            psi.UseShellExecute = true;
            psi.Verb = "OPEN";
            // Starts msiexec without waiting for it, so the caller shuts the application down
            // while the installer runs.
            Process.Start(psi);
        }

        private void RefreshBelreVoPrograms()
        {
            BelreVoPrograms = BelreVoProgram.GetBelreVoPrograms();
        }
        #endregion

        #region Public Properties

        public ICommand InstallCommand
        {
            get { return _installCommand; }
        }
        
        public ICommand KillCommand
        {
            get { return _killCommand; }
        }

        public ObservableCollection<BelreVoProgram> BelreVoPrograms
        {
            get { return _fdsProcs; }
            set
            {
                // The lock covers only the field swap; the getter reads the field without it.
                lock (_processesLock)
                {
                    _fdsProcs = value;
                }
                this.RaisePropertyChanged("BelreVoPrograms");
            }
        }

        public bool CanShowKillCommand
        {
            get { return _numTimesInstallClicked >= 3; }
        }

        #endregion
    }
}
