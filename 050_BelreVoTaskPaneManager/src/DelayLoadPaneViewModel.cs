using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Manager
{
    /// <summary>
    /// Custom pane view model that is instantiated without a pane.<br />
    /// Useful where we don't want to have any effect on a pane unless it's actually selected.
    /// </summary>
    public class DelayLoadPaneViewModel : PaneViewModel
    {
        /// <summary>
        /// Holds the type and ID needed to build the real pane on first use.
        /// </summary>
        private readonly HostableControlWrapper _wrapper;
        private bool _isInstantiated;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="source">Lightweight pane wrapper for general pane information.</param>
        public DelayLoadPaneViewModel(HostableControlWrapper source) : base(source)
        {
            _wrapper = source;
        }

        /// <summary>
        /// Custom pane component.
        /// </summary>
        public override HostableControl Pane
        {
            get
            {
                // Reading Pane forces creation, so even a read that only inspects the pane pays
                // the full construction cost.
                if (!_isInstantiated)
                {
                    //If the pane has not been instantiated, do so now using the lightweight pane wrapper properties.
                    LoadActualPane();
                }

                return base.Pane;
            }
        }

        /// <summary>
        /// Pane selection flag.
        /// </summary>
        public override bool Selected
        {
            set
            {
                //If the pane is about to show up, instantiate it before flagging it as selected.
                if (value && !_isInstantiated)
                {
                    // Deselecting never loads a pane; only selecting one that is still unloaded
                    // triggers creation.
                    LoadActualPane();
                }
                
                base.Selected = value;
            }
        }

        /// <summary>
        /// Actually instantiates the pane.
        /// </summary>
        private void LoadActualPane()
        {
            // For non-OIRemote types the ID is ignored by NewPaneOfType; for OIRemote it is the
            // feature ID from the wrapper.
            HostableControl control = PaneFactory.NewPaneOfType(_wrapper.PaneType, _wrapper.ID);
            base.Pane = control;
            // Set after assignment, so if construction throws, the next access tries to load
            // again.
            _isInstantiated = true;
        }
    }
}
