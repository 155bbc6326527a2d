/*
 * Connects a WordMonitor's buffered selection events to the shared active-object logic in
 * ActiveObjectMonitorBase. It subscribes in the constructor and unsubscribes in Dispose, and it
 * forwards each event's SelectionInfo to the base OnSelectionChanged. When the base asks for new
 * active objects, it passes the director, the monitor's application and the previous selection to
 * WordActiveObjectSelectionFactory. A null monitor is tolerated: no subscription is made and the
 * application passed on is null.
 */
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.Word
{
    /// <summary>
    /// Office monitor to catch changes to the user's selection in Word and inform any interested parties
    /// in terms of Active Objects
    /// </summary>
    public class WordActiveObjectMonitor : ActiveObjectMonitorBase
    {
        WordMonitor _wordMonitor;
        public WordActiveObjectMonitor(WordMonitor officeMonitor, BelreVo.Interop.CoiDirector.ICoiDirectorInternal coiDirector)
            : base(officeMonitor, coiDirector)
        {
            
            _wordMonitor = officeMonitor;
            if (_wordMonitor != null)
            {
                _wordMonitor.BufferedSelectionChanged += OnSelectionChanged;
            }
        }

        public override void Dispose()
        {
            if (_wordMonitor != null)
            {
                 // Unsubscribing before the base cleanup stops the monitor from calling into this
                 // object after it is disposed.
                 _wordMonitor.BufferedSelectionChanged -= OnSelectionChanged;
            }
            base.Dispose();
        }


        protected override List<IActiveObjectSelection> GetNewActiveObjects()
        {
            WordApplication wordApp = null;
            if (_wordMonitor != null)
            {
                wordApp = _wordMonitor.WordApp;
            }
            // A previous selection that is not a WordSelectionInfoBase arrives here as null. The
            // factory's catch blocks then turn the resulting errors into empty results.
            return WordActiveObjectSelectionFactory.GetActiveObjectsFromSelection(_coiDirector,
                                                                                  wordApp,
                                                                                  _prevOriginalSelection as WordSelectionInfoBase);
        }

        private void OnSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Unwraps the event arguments so that the base class receives only the selection info.
            OnSelectionChanged(e.SelectionInfo);
        }


    }
}
