/*
 * A page view model with no state or commands of its own.
 */
using GalaSoft.MvvmLight;

namespace TelneTec
{
    public class CannotUpdateViewModel : ViewModelBase
    {
        public CannotUpdateViewModel()
        { }
    }
}
