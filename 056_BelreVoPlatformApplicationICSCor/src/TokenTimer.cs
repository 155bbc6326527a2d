/*
 * Records named time points against a stopwatch started at construction, storing each one in a
 * TokenTimerDatabase as a message with a token and a slice id. Message ids and slice ids come from
 * static counters, so they are unique across all TokenTimer instances in the process. After
 * SealTimer, snapshots, section sealing, thread tags and all property setters are silently
 * ignored, while getters and XML dumps still read the database. Printing goes through
 * AcceptPrinter, which is skipped when printing is disabled or another print is already running.
 */
using System;
using System.Diagnostics;
using System.Diagnostics.Contracts;
using System.IO;
using System.Threading;

namespace BelreVo.Platform.Application.ICS.Core
{
    public sealed class TokenTimer : IDisposable
    {
        public int InstanceId { get; private set; }
        private readonly Stopwatch _stopwatch;
        private readonly TokenTimerDatabase _database;

        private readonly Guid _guid;

        private static int _messageIdGenerator;
        private static int _sliceIdGenerator;

        private int _isPrinting;
        private volatile bool _isPrintingDisabled;
        private volatile bool _isTimerSealed;

        private bool IsDisposed { get; set; }

        public TokenTimer(TokenTimerDatabase database, int instanceId, Guid guid)
        {
            Contract.Requires(database != null);
            
            InstanceId = instanceId;
            _stopwatch = Stopwatch.StartNew();
            _database = database;

            _guid = guid;
            _database.TrySetGuid(guid);
        }

        /// <summary>
        /// The copy shares the same Stopwatch instance, so both timers measure from the same start,
        /// but it uses the database's DeepCopy. The sealed and printing-disabled flags are not
        /// copied and start false, and TrySetGuid is not called again.
        /// </summary>
        private TokenTimer(TokenTimer timer)
        {
            InstanceId = timer.InstanceId;
            _stopwatch = timer._stopwatch;
            _database = timer._database.DeepCopy();
            _guid = timer._guid;
        }

        public TokenTimer DeepCopy()
        {
            return new TokenTimer(this);
        }

        // Not a true lock object and won't be good in a highly multithreaded environment - threads will block, and it will be thread race sensitive,
        // although that was to be byt-passed anyway.
        private void TimerSealedWrapper(Action action)
        {
            if (_isTimerSealed)
                return;
            
            action();
        }

        public void SealSection(string token)
        { 
            TimerSealedWrapper(() => _database.SealSection(token));
        }

        public void TakeSnapshot(string message, string token, int sliceId)
        {
            // The message id is taken inside the lambda, so a sealed timer consumes no ids.
            // Elapsed time is read when the snapshot runs and counts milliseconds since
            // construction.
            TimerSealedWrapper(() => _database.AddMessage(message, token, _stopwatch.ElapsedMilliseconds, Interlocked.Increment(ref _messageIdGenerator), sliceId));
        }

        public void TakeSnapshot(string message, string token)
        {
            // Each call gets a fresh slice id, so snapshots made through this overload never share
            // a slice.
            TakeSnapshot(message, token, GenerateNewSectionSliceID());
        }

        public void TakeSnapshot(string message)
        {
            // The message text also serves as the token.
            TakeSnapshot(message, message);
        }

        public int GenerateNewSectionSliceID()
        {
            return Interlocked.Increment(ref _sliceIdGenerator);
        }

        public IDisposable CreateSnapshotScopeGuard(string message, string token)
        {
            // The guard records its start entry at construction and its end entry on Dispose, both
            // with this slice id and token, so the pair can be matched. Each further Dispose call
            // records another end entry.
            return new SnapshotGuard(message, token, TakeSnapshot, Interlocked.Increment(ref _sliceIdGenerator));
        }

        public IDisposable CreateSnapshotScopeGuard(string message)
        {
            return CreateSnapshotScopeGuard(message, message);
        }

        // This is meant to be used in the main entry of our operation, and will generally be the
        // only one that does.
        public void DisablePrinting()
        {
            _isPrintingDisabled = true;    
        }

        // Ensures only one thread attempts to print the timer, and never multiple.
        private void IsPrintingWrapper(Action a)
        {
            // A second caller that arrives while a print is running returns at once without
            // printing; it does not wait.
            if (Interlocked.CompareExchange(ref _isPrinting, 1, 0) != 0)
                return;

            a();
            Interlocked.CompareExchange(ref _isPrinting, 0, 1);
        }

        public string Name { get { return _database.Name; } }

        public bool TryDumpDatabaseToXml(string filePath)
        {
            if (string.IsNullOrEmpty(filePath))
                return false;

            using (var sw = new StreamWriter(filePath))
            {
                // The schema file name appends ".xsd" to the full path, so "run.xml" yields
                // "run.xml.xsd".
                using (var schemaWriter = new StreamWriter(filePath + ".xsd"))
                {
                    return TryDumpDatabasetoXml(sw, schemaWriter);
                }
            }
        }

        public bool TryDumpDatabasetoXml(TextWriter xmlWriter, TextWriter schemaWriter)
        {
            if (xmlWriter == null || schemaWriter == null)
                return false;

            // Only IOException and ArgumentException are turned into false; any other exception
            // from serialization or writing reaches the caller.
            try
            {
                xmlWriter.Write(_database.SerializeToXml());
                schemaWriter.Write(_database.SerializeSchema());
            }
            catch (IOException)
            {
                return false;
            }
            catch (ArgumentException)
            {
                return false;
            }

            return true;
        }

        public void TagThread(ThreadTag tag)
        {
            TimerSealedWrapper(() => _database.TagThread(Thread.CurrentThread, tag));
        }

        public string ChartPath
        {
            get { return _database.ChartPath; }
            // Like the other setters below, assignments are dropped without error once the timer
            // is sealed.
            set { TimerSealedWrapper(() => _database.ChartPath = value); }
        }

        public string StylesetPath
        {
            get { return _database.StylsetPath; }
            set { TimerSealedWrapper(() => _database.StylsetPath = value); }
        }

        public string Identifier
        {
            get { return _database.Identifier; }
            set { TimerSealedWrapper(() => _database.Identifier = value); }
        }

        public bool IsFendemexRunning
        {
            get { return _database.IsFendemexRunning; }
            set { TimerSealedWrapper(() => _database.IsFendemexRunning = value); }
        }

        public bool IsThirdpipeFailing
        {
            get { return _database.IsThirdpipeFailing; }
            set { TimerSealedWrapper(() => _database.IsThirdpipeFailing = value); }
        }

        public bool MultipleInstancesDetected
        {
            get { return _database.MultipleInstancesDetected; }
            set { TimerSealedWrapper(() => _database.MultipleInstancesDetected = value); }
        }


        public DateTime CreationTime
        {
            get { return _database.CreationDate; }
        }

        public string StartupReason
        {
            get { return _database.StartupReason; }
            set { TimerSealedWrapper(() => _database.StartupReason = value); }
        }

        public string HostProcess
        {
            get { return _database.HostProcess; }
            set { TimerSealedWrapper(() => _database.HostProcess = value); }
        }

        public void AcceptPrinter(ITokenTimerDatabasePrinter printer)
        {
            // Returns without printing once DisablePrinting has been called. Otherwise the printer
            // receives the database together with this timer's instance id and guid.
            if (_isPrintingDisabled)
                return;

            IsPrintingWrapper(() => printer.Print(_database, InstanceId, _guid));
        }

        public void SealTimer()
        {
            // Sealing is one-way; nothing in this class clears the flag.
            _isTimerSealed = true;
        }

        public void Dispose()
        {
            if (IsDisposed) 
                return;

            // The flag turns repeat calls made one after another into no-ops, so the database is
            // disposed only once by them.
            _database.Dispose();

            IsDisposed = true;
        }

        private class SnapshotGuard : IDisposable
        {
            private readonly string _message;
            private readonly string _token;
            private readonly  Action<string, string, int> _addTimeEntry;
            private readonly int _sliceId;
            
            public SnapshotGuard(string message, string token, Action<string, string, int> addTimeEntry, int sliceId)
            {
                _message = message;
                _token = token;
                _addTimeEntry = addTimeEntry;
                _sliceId = sliceId;

                addTimeEntry(@"Guard Start - " + message, token, _sliceId);
            }
            public void Dispose()
            {
                _addTimeEntry(@"Guard End - " + _message, _token, _sliceId);
            }
        }
    }
}
