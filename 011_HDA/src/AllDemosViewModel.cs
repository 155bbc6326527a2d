using HDA.Demos;
using log4net;
using System.ComponentModel;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;

namespace HDA
{
    // This is the class that holds the information of all the demos and
    // controls what demo is shown when requested.
    // One instance of this is created by the HDAApplication.
    public class AllDemosViewModel : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;
        
        // This is the collection of all registered demos
        public ObservableCollection<Demo> AllDemos { get; private set; }
        // We also need the demo repository to be accessible
        private DemoRepository mRepository;
        
        // Initialize our collection of demos
        public AllDemosViewModel(DemoRepository repository)
        {
            mRepository = repository;

            // The order shown in the list is the order the demos were registered in.
            AllDemos = new ObservableCollection<Demo>(repository.GetAllDemos());
            if (AllDemos.Count > 0)
            {
                // Selecting the first demo here also loads it, so one page is built at startup; an
                // empty repository leaves CurrentDemo null.
                CurrentDemo = AllDemos[0];
            }
        }

        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }
        
        // This is our current demo.
        private Demo mCurrentDemo;
        public Demo CurrentDemo
        {
            get
            {
                return mCurrentDemo;
            }
            set
            {
                // Since the demo is lazy-loaded before it is shown,
                // it is loaded here. It might not have been loaded already,
                // if the user selected a demo that
                // didn't get loaded until the user switched to it.
                mCurrentDemo = value;
                // The value must not be null, since Load is called on it at once.
                mCurrentDemo.Load();
                // Raised after loading, so bindings on CurrentDemo see a demo whose Content is
                // already built.
                OnPropertyChanged("CurrentDemo");
            }
        }
    }
}
