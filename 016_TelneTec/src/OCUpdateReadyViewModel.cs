using System;
using System.Threading;
using System.Diagnostics;
using System.Windows.Input;
using System.Collections.ObjectModel;
using GalaSoft.MvvmLight.Command;
using System.Windows;

namespace TelneTec
{
    /// <summary>
    /// Sits in front of the UpdateReady.xaml VIEW
    /// </summary>
    public class OCUpdateReadyViewModel : GalaSoft.MvvmLight.ViewModelBase
    {
        #region Members and Constructor
        
        /// <summary>
        /// Command that is fired when the Update button is clicked
        /// </summary>
        private GalaSoft.MvvmLight.Command.RelayCommand<ApplicationViewModel> _updateCommand;

        /// <summary>
        /// Command that is fired when Kill button is clicked
        /// </summary>
        private GalaSoft.MvvmLight.Command.RelayCommand _killCommand;

        /// <summary>
        /// Private holder for the <see cref="ObservableCollection{T}"/>
        /// of <see cref="BelreVoProgram"/> instances that is stored in <see cref="BelreVoPrograms"/>
        /// </summary>
        private ObservableCollection<BelreVoProgram> _fdsProcs;

        /// <summary>
        /// Holding place for the string to be placed into <see cref="InstructionText"/>
        /// </summary>
        private string _instructionText;

        /// <summary>
        /// Holding place for the string to be placed intro <see cref="EndProcessesText"/>
        /// </summary>
        private string _endProcessesText;

        // Used to show the "kill" button after the user has clicked "Update" at least 3 times.
        private int _numTimesApplyClicked;

        /// <summary>
        /// private placeholder to use when locking when setting the value of <see cref="BelreVoPrograms"/>
        /// </summary>
        private readonly Object _processesLock;

        /// <summary>
        /// private bool variable that is set in <see cref="CheckProcessStatus(Object)"/> for when to refresh the programs.
        /// </summary>
        private volatile Boolean _refreshProcesses;

        /// <summary>
        /// Constructor for the View Model. Janky MVVM (has a direct relationship to layers above it).
        /// But works well enough.
        /// </summary>
        public OCUpdateReadyViewModel()
        {
            // The Update command takes an ApplicationViewModel argument, but ExecuteUpdateCommand
            // never reads it.
            _updateCommand = new RelayCommand<ApplicationViewModel>(ExecuteUpdateCommand);
            _killCommand = new RelayCommand(ExecuteKillCommand);
            _numTimesApplyClicked = 0;

            //create the lock place holder
            _processesLock = new Object();

            //queuing up work to check on the status of BelreVoPrograms
            ThreadPool.QueueUserWorkItem(CheckProcessStatus);
        }
        #endregion

        #region Methods
        /// <summary>
        /// Method that is fired by the Thread pool task started in the constructor.
        /// This method is used to watch for the closure or the starting of programs.
        /// This method watches for changes in the status of all of the known programs by
        /// refreshing them every 5 seconds and resetting <see cref="BelreVoPrograms"/>.
        /// 
        /// This method is useful for keeping the TelneTec (specifically, the msg listing what to close)
        /// in sync with currently running programs.
        /// </summary>
        /// <param name="threadContext">parameter is not used but the method signature is needed for 
        /// <see cref="ThreadPool.QueueUserWorkItem(WaitCallback)"/> - the method that fires this method.</param>
        private void CheckProcessStatus(Object threadContext)
        {
            // The flag is set true here on the pool thread, so a shutdown that clears it before
            // this runs would be overwritten and the loop would keep going.
            _refreshProcesses = true;
            // The loop only ends when ExecuteUpdateCommand finds no programs left; until then the
            // list is replaced every 5 seconds from this background thread.
            while (_refreshProcesses)
            {
                // This assigns BelreVoPrograms off the UI thread, which replaces the whole
                // collection rather than editing it in place.
                RefreshBelreVoPrograms();
                Thread.Sleep(5000); //check every 5 seconds
            }
        }

        /// <summary>
        /// Refreshes the running programs; shuts the application down when none are left,
        /// otherwise counts the click.
        /// </summary>
        private void ExecuteUpdateCommand(ApplicationViewModel x)
        {
            // Refresh the list of programs each time the user clicks "Update".
            RefreshBelreVoPrograms();


            // Check (right before Online starts applying the update
            // to see if there's no more programs running.
            // If that's the case, stop checking and close the app.
            if (BelreVoPrograms.Count == 0)
            {
                // Clearing the flag first stops the background loop; it exits after its current
                // sleep of up to 5 seconds.
                _refreshProcesses = false;
                // Background processes are ended only on this path, once no listed program is
                // left, before the application shuts down.
                BackgroundBelreVoProgram.KillAllBackgroundProcesses();
                Application.Current.Shutdown();
                return;
            }


            // Increment the counter indicating how many times the
            // "Update" button has been clicked.
            _numTimesApplyClicked++;

            // CanShowKillCommand has no setter, so the view only sees the new click count through
            // this notification.
            RaisePropertyChanged("CanShowKillCommand");
        }

        /// <summary>
        /// Kill processes
        /// </summary>
        private void ExecuteKillCommand()
        {
            // Clear empties the shown list at once; the next refresh, within 5 seconds or on the
            // next Update click, replaces it with whatever is still running.
            BelreVoProgram.KillBelreVoPrograms();
            BelreVoPrograms.Clear();
        }

        /// <summary>
        /// Refreshes the list of active programs that may be running in addition to OL.
        /// </summary>
        private void RefreshBelreVoPrograms()
        {
            // The setter never checks for null, so GetBelreVoPrograms must return a collection,
            // even an empty one, or the Count check there throws.
            BelreVoPrograms = BelreVoProgram.GetBelreVoPrograms();
        }
        #endregion

        #region Properties

        #region _updateCommand Members
        /// <summary>
        /// Gets the Command that fires when the Update button is clicked
        /// </summary>
        public ICommand UpdateCommand
        {
            get { return _updateCommand; }
        }
        #endregion

        #region _killCommand Members
        /// <summary>
        /// Gets the Command that fires when the Kill button is clicked
        /// </summary>
        public ICommand KillCommand
        {
            get { return _killCommand; }
        }
        #endregion

        #region _fdsProcs Members
        /// <summary>
        /// Gets a list of all the running programs. It is set with the 
        /// status of each <see cref="BelreVoProgram"/>. RaiseProperty changed alerting
        /// the View to new data.
        /// </summary>
        public ObservableCollection<BelreVoProgram> BelreVoPrograms
        {
            get
            {
                return _fdsProcs;
            }
            set
            {
                // lock and then update the _fdsProcs with this thread safe code block
                lock (_processesLock)
                {
                    // The lock covers the field and both texts together, so the instruction and
                    // button text always match the count of the list just stored.
                    _fdsProcs = value;
                    // Exactly one program gives the singular texts; zero or several give the
                    // plural ones.
                    if (_fdsProcs.Count == 1)
                    {
                        InstructionText = "To start using the latest update, please close the following program and click 'Update'.";
                        EndProcessesText = "End Process";
                    }
                    else
                    {
                        InstructionText = "To start using the latest update, please close the following programs and click 'Update'.";
                        EndProcessesText = "End Processes";
                    }
                }

                // This is raised after the lock is released, so handlers never run while it is
                // held.
                RaisePropertyChanged("BelreVoPrograms"); // system thread safe code
            }
        }
        #endregion

        #region _instructionText Members

        /// <summary>
        /// Gets and sets the string that is the instruction text. Raises a property changed event
        /// on the setter.
        /// </summary>
        public String InstructionText
        {
            get
            {
                return _instructionText;
            }
            set
            {
                _instructionText = value;
                RaisePropertyChanged("InstructionText");
            }
        }

        #endregion

        #region _endProcessesText Members
        /// <summary>
        /// Gets and sets the text that reads "End Process" or "End Processes".
        /// </summary>
        public String EndProcessesText
        {
            get
            {
                return _endProcessesText;
            }
            set
            {
                _endProcessesText = value;
                RaisePropertyChanged("EndProcessesText");
            }
        }
        #endregion

        #region _numTimesApplyClicked Members
        /// <summary>
        /// Gets whether or not the user has clicked the apply/update button enough to show the
        /// Kill Task button.
        /// </summary>
        public bool CanShowKillCommand
        {
            get
            {
                // The Kill button shows from the third Update click that still finds programs
                // running; a click that finds none shuts down instead of counting.
                return _numTimesApplyClicked >= 3;
            }
        }

        #endregion

        #endregion
    }
}
