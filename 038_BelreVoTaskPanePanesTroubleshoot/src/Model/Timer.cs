/*
 * Times repeated runs of one operation. Each MeasureBefore starts and stores a new measurement,
 * which MeasureAfter then completes, so calls must alternate and begin with MeasureBefore.
 * Durations can be read for each run, for the latest run, or as an average.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.TaskPane.Panes.Troubleshooting.Model
{
    public class Timer
    {
        private readonly List<Measurement> _measurements = new List<Measurement>();

        public string Type;
        public int Iterations;
        private Measurement _currentMeasurement;

        public Timer(string type, int iterations)
        {
            Type = type;
            Iterations = iterations;
        }

        public class Measurement
        {
            public DateTime Start;
            public DateTime End;
            public TimeSpan Duration;

            public void SetDuration()
            {
                Duration = End.Subtract(Start);
            }

            public override string ToString()
            {
                return Shared.TimeSpanToString(End.Subtract(Start));
            }
        }

        public void MeasureBefore()
        {
            _currentMeasurement = new Measurement
            {
                Start = DateTime.Now
            };
            _measurements.Add(_currentMeasurement);
        }

        public void MeasureAfter()
        {
            _currentMeasurement.End = DateTime.Now;
            _currentMeasurement.SetDuration();
        }

        public TimeSpan GetLatestReport()
        {
            return _currentMeasurement.Duration;
        }

        public IEnumerable<TimeSpan> GetAllTimes()
        {
            return _measurements.Select(measurement => measurement.Duration).ToList();
        }

        /// <summary>
        /// This needs at least one measurement, since the count is the divisor, and each
        /// measurement should already have been ended by MeasureAfter.
        /// </summary>
        public TimeSpan GetAverage()
        {
            var runningTotal = new TimeSpan();
            runningTotal = _measurements.Aggregate(runningTotal, (current, measurement) => current.Add(measurement.End.Subtract(measurement.Start)));
            // The cast happens before the division, so whole milliseconds are divided as integers:
            // runs of 120.4 ms and 85.3 ms total 205.7 ms, which becomes 205 and then 102 ms.
            return new TimeSpan(0, 0, 0, 0, (int)runningTotal.TotalMilliseconds / _measurements.Count);
        }
    }
}
