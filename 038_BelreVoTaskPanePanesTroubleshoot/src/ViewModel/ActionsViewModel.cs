/*
 * Lists every troubleshooting action from the Constants table as a checkable item and runs the
 * checked ones inside one log topic.
 */
using System;
using System.Collections.Generic;
using BelreVo.TaskPane.Panes.Troubleshooting.Controls;
using BelreVo.TaskPane.Panes.Troubleshooting.Model;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Troubleshooting.ViewModel
{
    public class ActionsViewModel : ViewModelBase
    {
        #region Properties
        public List<CheckableItem<Model.Action>> AllActions { get; set; }
        #endregion

        public ActionsViewModel()
        {
            AllActions = new List<CheckableItem<Model.Action>>();

            // GetUpperBound(0) is the last row index, so the loop visits every row; column 0 gives
            // the id, column 1 the description.
            for (int index = 0; index <= Constants.AllActions.GetUpperBound(0); index++)
            {
                var action = new Model.Action(Constants.AllActions[index, 0], Constants.AllActions[index, 1]);
                // The label is the id, which RunSelected later passes to the handler.
                AllActions.Add(new CheckableItem<Model.Action>(action, action.Id));
            }
        }

        public void ClearChecked()
        {
            foreach (var item in AllActions)
            {
                item.IsChecked = false;
            }
        }

        public void RunSelected()
        {
            // All action output nests under this topic, and the close below returns Current to its
            // previous level.
            TreeLogViewModel.Current.OpenTopic(String.Format("{0} {1} - Troubleshooting Actions", DateTime.Now.ToShortTimeString(), Shared.GetFilename()));
            foreach (var item in AllActions)
            {
                if (!item.IsChecked) continue;
                ActionHandlerViewModel.Run(item.Label);
            }
            TreeLogViewModel.Current.CloseTopic();
        }
    }
}
