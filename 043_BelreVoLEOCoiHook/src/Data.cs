using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using BelreVo.LEO.CoiHook.Properties;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using Excel = Microsoft.Office.Interop.Excel;
using Marshal = System.Runtime.InteropServices.Marshal;

namespace BelreVo.LEO.CoiHook
{
    // Holds information on a range that is being resized.
    public class ArrayResizeData : IEquatable<ArrayResizeData>
    {

        public int ResultRows { get; set; }
        public int ResultCols { get; set; }
        public Excel._Worksheet ParentWs { get; set; }
        public string StartingAddress { get; set; }
        public string Formula { get; set; }

        private Excel.Range _caller;
        /// <summary>
        /// Setting a cell inside an array formula takes the whole array range and its array
        /// formula. Any formula not beginning with =FDS clears the caller and the formula. Setting
        /// null throws.
        /// </summary>
        public Excel.Range CallingRange
        {
            get { return _caller; }

            set
            {
                if( value.SafeHasArray() )
                {
                    _caller = value.CurrentArray;
                    Formula = value.SafeGetFormulaArray();
                }
                else
                {
                    _caller = value;
                    Formula = value.SafeGetFormula();
                }
                if (Formula == null || !Formula.StartsWith("=FDS"))
                {
                    _caller = null;
                    Formula = null;
                    return;
                }

                ParentWs = _caller.Worksheet;
                // The address comes from the value passed in, not the expanded array, so for an
                // array member it may not be the array's top-left cell.
                StartingAddress = value.GetFirstCellAddress();
            }
        }

        public bool Equals( ArrayResizeData other )
        {
            // Two entries are the same resize when sheet and start address match; GetHashCode is
            // not overridden, so hashed collections do not use this.
            return other != null && ParentWs == other.ParentWs && StartingAddress.Equals( other.StartingAddress );
        }

        // Restores the formula.
        public void Restore( )
        {
            if( CallingRange.Count == 1 )
            {
                // A single cell takes an ordinary formula; assigning FormulaArray to one cell
                // would turn it into an array formula.
                CallingRange.Formula = Formula;
            }
            else
            {
                try
                {
                    CallingRange.FormulaArray = Formula;
                }
                catch( Exception e )
                {
                    Log.Warn( "Unable to restore original formula for range " + CallingRange.SafeGetAddress( true ), e );
                    // If the array formula cannot be written back across the range, only the first
                    // cell gets it, so at least the formula is kept.
                    CallingRange.GetFirstCell( ).Formula = Formula;
                }
            }
        }
    }

    // Holds information for hyperlink audit notes.
    public class AuditData
    {
        public readonly Excel.Range CallingRange;
        public readonly object Links;
        public readonly bool IsTranspose;

        public AuditData( Excel.Range callingRange, object links, bool isTranspose )
        {
            CallingRange = callingRange;
            Links = links;
            IsTranspose = isTranspose;
        }
    }

    // Holds information on the original formula text and cell value during a deactivation.
    public class DeactivationData
    {
        public string Formula { get; set; }
        public string OriginalValue { get; set; }
        public string Dimensions { get; set; }
    }

    public class LocalizedDescriptionAttribute : DescriptionAttribute
    {
        private readonly string _resourceKey;

        public LocalizedDescriptionAttribute( string resourceKey )
        {
            _resourceKey = resourceKey;
        }

        public override string Description
        {
            get
            {
                string desc = Resources.ResourceManager.GetString( _resourceKey, Resources.Culture );
                // A missing or empty resource returns the key itself, so a missing translation
                // shows the key rather than an empty label.
                return ( string.IsNullOrEmpty( desc ) ? _resourceKey : desc );
            }
        }
    }

    internal class RoundedProgress
    {
        private byte _progress;
        private readonly int _incrementSize;
        private readonly Action<byte> _progressCallback;

        public RoundedProgress(byte incrementSize, Action<byte> progressCallback)
        {
            // The zero check is the only live one for a byte; anything over 100 is refused
            // explicitly.
            if (incrementSize <= 0 || incrementSize > 100)
            {
                throw new ArgumentException("Increment size must be in range (0,100]");
            }
            _incrementSize = incrementSize;
            _progressCallback = progressCallback;
        }

        /// <summary>
        /// Gets or sets progress.
        /// Setting the value will update internal progress to the highest increment allowed given the value but not higher.
        /// If the value is outside 0-100 it will raise an ArgumentException.
        /// The progressCallback will be triggered if a new increment is reached when a new value is set.
        /// </summary>
        public byte Progress
        {
            get { return _progress; }
            set
            {
                if (value > 100)
                {
                    throw new ArgumentException("Progress must be in range [0,100]");
                }
                // Progress is rounded down to a whole increment: with increment 15, a value of 47
                // gives 45. A value of 100 gives 90, so completion is never reported when the
                // increment does not divide 100.
                int lastProgressIncrement = Math.Min(((value / _incrementSize) * _incrementSize), 100);
                // Progress only moves forward, and the callback fires once for each new increment
                // reached.
                if (lastProgressIncrement <= _progress)
                {
                    return;
                }
                _progress = (byte)lastProgressIncrement;
                _progressCallback.Invoke(this.Progress);
            }
        }
    }

    /// <summary>
    /// Keeps track of progress for process of several tasks. 
    /// </summary>
    internal class TaskedProgress
    {
        private readonly RoundedProgress _progress;
        private byte _completedTaskProgress;
        private byte _currentTaskAllocation;

        private byte CurrentTaskAllocation
        {
            get { return _currentTaskAllocation; }
            set
            {
                if (value > 100)
                {
                    throw new ArgumentException("Task's progress allocation must be in range [0,100]");
                }
                _currentTaskAllocation = value;
            }
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="progressIncrement">the number of percentages update triggers the progress call back.</param>
        /// <param name="firstTaskSize">the first process task's progress contribution out of 100.</param>
        /// <param name="progressCallback">the call back when the next progress incrementation is reached.</param>
        public TaskedProgress(byte progressIncrement, byte firstTaskSize, Action<byte> progressCallback)
        {
            _progress = new RoundedProgress(progressIncrement, progressCallback);
            _completedTaskProgress = 0;
            CurrentTaskAllocation = firstTaskSize;
        }

        /// <summary>
        /// Set the current task as completed and move to the next task to be performed. 
        /// </summary>
        /// <param name="nextTaskSize">
        ///     the next task's progress contribution out of 100.
        ///     If the number exceed the remaining portion of 100, it will set to the highest percentages left.
        /// </param>   
        public void FinishTask(double nextTaskSize)
        {
            // The finished task's share is added, capped at 100; shares are committed only when
            // FinishTask is called.
            _completedTaskProgress = (byte)Math.Min(100, (_completedTaskProgress + CurrentTaskAllocation));
            // The next share is cut down to what remains: with 70 done and 50 asked for, it gets
            // 30.
            if (nextTaskSize + _completedTaskProgress > 100) { nextTaskSize = 100 - _completedTaskProgress; }
            CurrentTaskAllocation = (byte)nextTaskSize;
            Progress = _completedTaskProgress;
        }

        /// <summary>
        /// Update the progress of the current task. This will update the total progress correspondingly.
        /// </summary>
        /// <param name="progress">the current task's progress out of 100.</param>
        public void UpdateTask(byte progress)
        {
            if (progress > 100)
            {
                throw new ArgumentException("Task's progress allocation must be in range [0,100]");
            }

            // Overall progress is the completed share plus the scaled part of the current task: 40
            // done, share 30, at 50 percent gives 40 + 15 = 55.
            int progressValue = _completedTaskProgress + (CurrentTaskAllocation * progress / 100);
            Progress = (byte)Math.Min(100, progressValue);
        }


        public byte Progress
        {
            get { return _progress.Progress; }
            private set { _progress.Progress = (Byte)Math.Min((byte)100, value); }
        }
    }
}
