/*
 * Captures real-time messages into a list while switched on. When switched off, it appends them as
 * indented JSON between Start and End lines to a ticks file in the logs directory, then clears the
 * list. Messages arriving while off are dropped. An instance lock guards the on flag and the list,
 * so adding, turning on and turning off do not interleave.
 */
#region

using System;
using System.Collections.Generic;
using System.IO;
using BelreVo.Interop.EvdaRex;
using BelreVo.Interop.FDSSettingsDLL;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;
using Newtonsoft.Json;
using AppContracts = System.Diagnostics.Contracts;

#endregion

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    /// <summary>
    ///     Records real-time messages while turned on and writes them to a file when turned off.
    /// </summary>
    public class TickObserver
    {
        #region private members

        /// <summary>
        /// Static so that several observers appending to the same file do not interleave their
        /// blocks.
        /// </summary>
        private static readonly object PrintFileLock = new object();

        private readonly object _observerLock = new object();

        /// <summary>
        ///     List of messages received from rt while the observer is on.
        ///     Need read/write lock.
        /// </summary>
        private readonly IList<SerializableRTMessage> _tickerTicks;

        private bool _tickObserverIsOn;

        #endregion

        #region public methods

        public TickObserver()
        {
            _tickObserverIsOn = false;
            _tickerTicks = new List<SerializableRTMessage>();
        }

        public void TurnOn()
        {
            lock (_observerLock)
            {
                if (_tickObserverIsOn)
                {
                    return;
                }

                _tickObserverIsOn = true;
            }
        }

        public void TurnOff()
        {
            lock (_observerLock)
            {
                if (!_tickObserverIsOn)
                {
                    return;
                }

                _tickObserverIsOn = false;
                // Written while still holding the instance lock, so no message is added between
                // writing and clearing. A failed write still clears the list.
                PrintToFile();
                _tickerTicks.Clear();
            }
        }

        public void AddMessage(IRT_Message message)
        {
            AppContracts.Contract.Requires(message != null);

            lock (_observerLock)
            {
                if (!_tickObserverIsOn)
                {
                    return;
                }

                _tickerTicks.Add(new SerializableRTMessage(message));
            }
        }

        #endregion

        #region private methods

        private void PrintToFile()
        {
            // Any exception from opening or writing the file is caught and discarded, so a file
            // problem never propagates out of TurnOff.
            try
            {
                lock (PrintFileLock)
                {
                    using (var sw = File.AppendText(
                        Path.Combine(new FDSFileLocationsClass().getLogsDirectory(), "TicksFile.tick")))
                    {
                        sw.WriteLine("Start");
                        sw.WriteLine(
                            JsonConvert.SerializeObject(_tickerTicks, Formatting.Indented)
                        );
                        sw.WriteLine("End");
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        #endregion
    }
}
