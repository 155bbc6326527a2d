/*
 * Wraps one demo page type together with its display name and category, and creates the page only
 * when it is first needed. Load builds the page from the stored Type and keeps it as Content.
 * IsLoaded only checks whether Content is non-null, so later Load calls reuse the same page
 * instance.
 */
using System;
using System.Windows.Controls;
using System.Windows;
using System.ComponentModel;

namespace HDA
{
    public class Demo : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        private string mCategory;

        private Type mType;
        private string mName;
        private FrameworkElement mContent;
        private string mLoadErrorText;

        public Demo(Type demoType, string name, string category)
        {
            mType = demoType;
            mName = name;
            mContent = null;
            mCategory = category;
        }

        public void Load()
        {
            if (!IsLoaded)
            {
                // Activator.CreateInstance needs a public parameterless constructor. If the type
                // is not a FrameworkElement, the cast throws InvalidCastException. If the page
                // constructor throws, the exception leaves Load wrapped in a
                // TargetInvocationException.
                Content = (FrameworkElement) Activator.CreateInstance(mType);
            }
        }
        
        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// A list that binds to Demo objects without a display template shows this name.
        /// </summary>
        public override string ToString()
        {
            return mName;
        }

        public FrameworkElement Content
        {
            get
            {
                return mContent;
            }
            private set
            {           
                mContent = value;
                if (mContent != null)
                {
                    // NaN means auto-size in WPF, so the page fills whatever host it is placed in,
                    // whatever size its own markup sets.
                    mContent.Width = Double.NaN;
                    mContent.Height = Double.NaN;
                }
                OnPropertyChanged("Content");
            }
        }

        public bool IsLoaded
        {
            get
            {
                return mContent != null;
            }
        }
        
        public string Category
        {
            get {
                return mCategory;
            }
        }

        // Error message displayed when the demo is not able to load
        public string LoadErrorText
        {
            get
            {
                return mLoadErrorText;
            }
            private set
            {
                mLoadErrorText = value;
            }
        }
    }
}
