/*
 * Base for panels hosted by the Outlook main view model. Each panel keeps a reference to that
 * container and, as an ISioClientHost, exposes a description, a page number and a client, with no
 * client by default. BeginInit marks initialization as started and calls Init. The default Init
 * marks the panel initialized at once, while an override can set Inited later.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.OutlookMain.Utilities;
using System.ComponentModel;
using BelreVo.TaskPane.Panes.OutlookMain.Properties;
using BelreVo.TaskPane.Panes.OutlookMain.Interfaces;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.OutlookMain.ViewModels
{
    abstract class PanelForOutlookMainViewModel : ViewModelBase, ISioClientHost
    {
        #region Properties
        public abstract string SioHostDescription { get; set; }

        public OutlookMainViewModel Container { get; private set; }
        public bool InitStarted { get; protected set; }
        public bool Inited { get; protected set; }
        public virtual int OAPageID { get{return 17466;} }  // Main report
        public virtual ISioClient SioClient { get { return null; } }

        #endregion Properties

        protected PanelForOutlookMainViewModel(OutlookMainViewModel container)
        {
            InitStarted = false;
            Inited = false;
            Container = container;
        }

        public void BeginInit()
        {
            InitStarted = true;
            Init();
        }

        /// <summary>
        /// An override that does not call this base method must set Inited itself, or the panel
        /// keeps reporting that it is not initialized.
        /// </summary>
        protected virtual void Init()
        {
            Inited = true;  // just so that our UI doesn't do anything.
        }

        public virtual void RequestSioHostClosure() { }   
    }
}
