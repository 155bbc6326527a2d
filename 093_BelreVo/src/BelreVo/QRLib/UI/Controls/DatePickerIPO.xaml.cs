/*
 * A user control that exposes date settings as dependency properties. It also keeps a plain
 * notifying flag, isInTextBlock: the text-block mouse-enter handler sets it, and leaving the whole
 * control clears it. Each change raises PropertyChanged so bindings can react.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.ComponentModel;
namespace BelreVo.QRLib.UI.Controls
{
    public partial class DatePickerIPO : UserControl, INotifyPropertyChanged
    {
        public DatePickerIPO()
        {
            this.InitializeComponent();
            // The MouseLeave handler is attached only after the control has loaded, so leaving
            // before the first Loaded event does not clear the flag.
            this.Loaded += (o, e) =>
                {
                    this.MouseLeave += new System.Windows.Input.MouseEventHandler(ctlMouseLeave);                    
                };

        }

        #region Private Members

        public bool _isInTextBlock = false;        
        #endregion

        #region Private events
        private void ctlMouseLeave(object sender, System.Windows.Input.MouseEventArgs e)
        {
            isInTextBlock = false;
        }

        private void textblockMouseEnter(object sender, System.Windows.Input.MouseEventArgs e)
        {
            isInTextBlock = true;
        }
        #endregion
        

        #region Public Properties
        /// <summary>
        /// The setter raises PropertyChanged on every assignment, even when the value is unchanged.
        /// </summary>
        public bool isInTextBlock
        {
            get { return _isInTextBlock; }
            set { _isInTextBlock = value; OnPropertyChanged("isInTextBlock"); }
        }


        public DateTime? SelectedDate
        {
            get { return (DateTime?)GetValue(SelectedDateProperty); }
            set { SetValue(SelectedDateProperty, value); }
        }

        /// <summary>
        /// The default is new DateTime(), which is DateTime.MinValue and not null, so an unset
        /// SelectedDate still has a value.
        /// </summary>
        public static readonly DependencyProperty SelectedDateProperty
            = DependencyProperty.Register("SelectedDate", typeof(DateTime?),
            typeof(DatePickerIPO), new FrameworkPropertyMetadata(new DateTime()) );
            
    
        public DateTime? DisplayDateStart
        {
            get { return (DateTime?)GetValue(DisplayDateStartProperty); }
            set { SetValue(DisplayDateStartProperty, value); }
        }

        public static readonly DependencyProperty DisplayDateStartProperty
            = DependencyProperty.Register("DisplayDateStart", typeof(DateTime?),
            typeof(DatePickerIPO), new FrameworkPropertyMetadata(new DateTime()));

        /// <summary>
        /// Unlike the start date, the end date is a non-nullable DateTime, so it cannot be cleared
        /// to null. Its default is also DateTime.MinValue.
        /// </summary>
        public DateTime DisplayDateEnd
        {
            get { return (DateTime)GetValue(DisplayDateEndProperty); }
            set { SetValue(DisplayDateEndProperty, value); }
        }

        public static readonly DependencyProperty DisplayDateEndProperty
            = DependencyProperty.Register("DisplayDateEnd", typeof(DateTime),
            typeof(DatePickerIPO), new FrameworkPropertyMetadata(new DateTime()));

        public bool IsIPOSelected
        {
            get { return (bool)GetValue(IsIPOSelectedProperty); }
            set { SetValue(IsIPOSelectedProperty, value); }
        }

        public static readonly DependencyProperty IsIPOSelectedProperty
            = DependencyProperty.Register("IsIPOSelected", typeof(bool),
            typeof(DatePickerIPO), new FrameworkPropertyMetadata(false));


        protected virtual void OnPropertyChanged(string propertyName)
        {
            // Copies the delegate first, so a handler removed between the null check and the call
            // cannot cause a null reference.
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;
        #endregion 
    }
}
