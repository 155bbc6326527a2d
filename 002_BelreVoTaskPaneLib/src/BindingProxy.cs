/*
 * A WPF Freezable with a single Data dependency property that defaults to null. CreateInstanceCore
 * supplies the new BindingProxy that Freezable needs for its copies.
 */
using System.Windows;

namespace BelreVo.TaskPane.Lib
{
    public class BindingProxy : Freezable
    {
        protected override Freezable CreateInstanceCore()
        {
            return new BindingProxy();
        }

        public object Data
        {
            get { return GetValue(DataProperty); }
            set { SetValue(DataProperty, value); }
        }
        
        public static readonly DependencyProperty DataProperty =
            DependencyProperty.Register("Data", typeof(object), typeof(BindingProxy), 
                                        new UIPropertyMetadata(null));
    }

}
