/*
 * Holds the per-key pop-out window settings, stored under the PopState registry sub-path. A new
 * instance starts popped and visible, at 420x300, with an empty key and AutoPersist off. Popped
 * raises a property-change notification only when its value actually changes.
 */
using System.Drawing;

namespace BelreVo.TaskPane.Popout
{
    public class PopoutControlSettings : FloatingControlSettings
    {
        public const int DefaultWidth = 420;
        public const int DefaultHeight = 300;
        private bool _popped;
        public bool Popped
        {
            get { return _popped; }
            set
            {
                if (_popped == value) return;
                _popped = value;
                OnPropertyChanged();
            }
        }

        protected override string RegistrySubPath { get { return @"\PopState"; } }

        public PopoutControlSettings()
        {
            AutoPersist = false;
            _popped = true;
            _keyName = "";
            _floatSize = new System.Drawing.Size(DefaultWidth, DefaultHeight);
            _visible = true;
        }
    }
}
