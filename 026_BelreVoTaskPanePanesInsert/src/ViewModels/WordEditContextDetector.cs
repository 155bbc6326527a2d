/*
 * Extends the edit context detector with the selection-collection callback of IContextSelector.
 * That callback feeds the same ContextChanged event as the base class callbacks.
 */
namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    using BelreVo.TaskPane.Lib;
    using BelreVo.Utilities.Office;
    using System;

    /// <summary>The controller classes used in Chart, Formula, &amp; Screen detail editing.</summary>
    public class WordEditContextDetector : EditContextDetector, IContextSelector
    {
        #region Public Events
        public event EventHandler<BelreVo.Utilities.Office.SelectionChangedEventArgs> ContextSelected;
        #endregion

        #region Methods
        public void HandleSelectionCollectionChanged(ContextManagerBase             contextManager,
                                                     ActiveObjectsSelectionChangedArgs e)
        {
            // Subscribers recognize this case by its ActiveObjectsSelectionChangedArgs type.
            this.TriggerChange(e);
        }
        #endregion
    }
}
