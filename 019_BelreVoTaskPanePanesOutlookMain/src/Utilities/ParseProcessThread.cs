/*
 * Runs document parses on a dedicated thread and carries their outcomes back as event arguments.
 * ParseProcessThread creates ParseProcess objects bound to itself and to the dispatcher of its
 * constructing thread, starts one on a new thread through Run, and exposes Cancelled, which
 * ParseProcess polls and answers by throwing OperationCanceledException. _thread, _cancelled and
 * _pendingParseProcess are shared between caller and worker threads and are read or written while
 * _thisLock is held, either taken directly or held by Run around the launch.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Threading;

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    public class ParseProcessReportArgs : EventArgs
    {
        public string DocID { get; private set; }
        public TextRange TextRange { get; private set; }
        public ISet<Entity> PossibleMatches { get; private set; }


        public ParseProcessReportArgs(string docID, TextRange textRange, ISet<Entity> possibleMatches)
        {
            DocID = docID;
            TextRange = textRange;
            PossibleMatches = possibleMatches;
        }
    }

    public class ParseProcessStageCompleteArgs : EventArgs
    {
        public string DocID { get; private set; }
        public bool FinalStage { get; private set; }

        public ParseProcessStageCompleteArgs(string docID, bool finalStage)
        {
            DocID = docID;
            FinalStage = finalStage;
        }
    }

    public class ParseProcessTerminatedArgs : EventArgs
    {
        public string DocID { get; private set; }
        public bool Cancelled { get; private set; }
        public Exception Exception { get; private set; }

        public ParseProcessTerminatedArgs(string docID, bool cancelled, Exception exception)
        {
            DocID = docID;
            Cancelled = cancelled;
            Exception = exception;
        }
    }

    internal class ParseProcessThread
    {
        private Thread _thread = null;
        private bool _cancelled = false;
        private readonly object _thisLock = new object();

        private IParseProcess    _pendingParseProcess;           // parameters for the next call to run

        private readonly Dispatcher _reportDispatcher;


        internal bool Running
        {
            get
            {
                bool running;

                lock (_thisLock)
                {
                    running = _thread != null && _thread.IsAlive;
                }

                return running;
            }
        }

        internal bool Cancelled
        {
            get
            {
                bool cancelled;

                lock (_thisLock)
                {
                    cancelled = _cancelled;
                }

                return cancelled;
            }
        }


        public ParseProcessThread()
        {
            // Dispatcher.FromThread returns null for a thread with no Dispatcher, so this must be
            // constructed on the thread that should receive report events.
            _reportDispatcher = Dispatcher.FromThread( Thread.CurrentThread );
            _pendingParseProcess = null;
        }


        internal IParseProcess CreateParseProcess( string docID, string text )
        {
            return new ParseProcess( this, _reportDispatcher, docID, text );
        }


        /// <summary>
        /// Called only from Run with _thisLock held; because _thread is assigned under that lock,
        /// the worker's final block, which needs the same lock, cannot clear _thread before it is
        /// set.
        /// </summary>
        private void LaunchPendingProcess()
        {
            var parseProcessImpl = _pendingParseProcess as ParseProcess;

            if ( parseProcessImpl == null )
                throw new ArgumentException("ParseProcess type is not valid");//string is not localizeable


            // Consumes the pending slot so this process is handed to exactly one thread.
            _pendingParseProcess = null;

            ThreadStart func = () =>
                {
                    lock ( _thisLock )
                    {
                        // Each run starts uncancelled, so Cancelled reflects only requests made
                        // after this point.
                        _cancelled = false;
                    }

                    Exception exception = null;
                    bool      cancelled = false;

                    try
                    {
                        TPLogger.Info( "Parsing Started.");//string is not localizeable
                        parseProcessImpl.Parse();
                        TPLogger.Info( "Parsing Completed.");//string is not localizeable
                    }
                    catch ( OperationCanceledException )
                    {
                        cancelled = true;
                    }
                    catch ( Exception ex )
                    {
                        TPLogger.Error( ex );
                        exception = ex;
                        cancelled = true;
                    }

                    // Clearing _thread lets the next Run launch at once; ReportTerminated only
                    // queues the event on the dispatcher, so the handler runs later, outside this
                    // lock.
                    lock ( _thisLock )
                    {
                        _cancelled = cancelled;
                        _thread    = null;

                        // So that we can make things nice an atomic, we call back into the parse
                        // process to finalize it's data structure and update it's status.  We use this
                        // to pass a differing message to the receiver based on whether the process
                        // completed normally or threw an exception, etc.

                        parseProcessImpl.ReportTerminated( cancelled, exception );
                    }
                };
 
            _thread = new Thread( func );
            _thread.Start();
        }

        /// <summary>
        /// Stores the process and starts it only when no thread is active; otherwise it stays
        /// pending.
        /// </summary>
        internal void Run( IParseProcess parseProcess )
        {
            lock ( _thisLock )
            {
                _pendingParseProcess = parseProcess;

                if ( _thread == null )
                {
                    LaunchPendingProcess();
                }
            }
        }


        /// <summary>
        /// Only sets the flag; the running parse stops at its next EnsureNotCancelled check, and
        /// the flag stays set after the run ends until the next run starts.
        /// </summary>
        internal void Cancel()
        {
            lock ( _thisLock )
            {
                if ( _cancelled )
                    return;

                _cancelled = true;
            }
        }
    }
}
