/*
 * Keeps a bounded list of timestamped action/detail lines that can be re-sorted by time, action or
 * details, with every access guarded by one lock. Every Add appends and then trims from the front
 * once the list passes maxLines, so whatever sits at the front of the current order is discarded
 * first. Readers get a copy of the list through Lines. Sort sets each line's compareBy before
 * sorting in place.
 */
using System;
using System.Collections.Generic;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// A class to keep a sortable history of events.
    /// </summary>
    public class History
    {
        public class Line : IComparable
        {
            public enum CompareBy
            {
                DateTime,
                Details,
                Action
            }

            public DateTime datetime { get; private set; }
            public string action { get; private set; }
            public string details { get; private set; }
            public CompareBy compareBy = CompareBy.DateTime;
            public Line(string key, string message)
            {
                datetime = DateTime.Now;
                action = key;
                details = message;
            }

            private Line()
            {
            }

            #region IComparable Members

            /// <summary>
            /// Uses the compareBy field to decide comparison
            /// </summary>
            /// <param name="obj"></param>
            /// <returns></returns>
            public int CompareTo(object obj)
            {
                // The comparison key comes from this instance's compareBy, not the other line's,
                // which is why Sort sets the same key on every line before calling List.Sort.
                Line other = obj as Line;
                if (compareBy == CompareBy.DateTime)
                {
                    return datetime.CompareTo(other.datetime);
                }
                else if (compareBy == CompareBy.Action)
                {
                    return action.CompareTo(other.action);
                }
                else if (compareBy == CompareBy.Details)
                {
                    return details.CompareTo(other.details);
                }
                return 0;
            }

            #endregion
        }

        /// <summary>
        /// When the count passes 250 it is cut back to 200 by removing from index 0; for example,
        /// 251 lines lose 51, and a batch that brings the total to 300 loses 100.
        /// </summary>
        const int minLines = 200;
        const int maxLines = 250;
        
        List<Line> lines = new List<Line>(maxLines + 10);
        object llock = new object();

        public void Add(List<Line> historyLines)
        {
            lock (llock)
            {
                foreach (Line line in historyLines)
                {
                    lines.Add(line);
                }

                if (lines.Count > maxLines)
                {
                    lines.RemoveRange(0, lines.Count - minLines);
                }
            }
        }

        public void Add(Line line)
        {
            lock (llock)
            {
                lines.Add(line);
                if (lines.Count > maxLines)
                {
                    lines.RemoveRange(0, lines.Count - minLines);
                }
            }
        }

        public void Add(string key, string message)
        {
            lock (llock)
            {
                Line line = new Line(key, message);
                lines.Add(line);
                if (lines.Count > maxLines)
                {
                    lines.RemoveRange(0, lines.Count - minLines);
                }
            }
        }

        public List<Line> Lines
        {
            get
            {
                lock (llock)
                {
                    // A new list is returned so callers can iterate it outside the lock, but the
                    // Line objects themselves are shared, not copied.
                    return new List<Line>(lines);
                }
            }
        }

        public void Sort(Line.CompareBy cmpby)
        {
            lock (llock)
            {
                foreach (Line line in lines)
                {
                    line.compareBy = cmpby;
                }
                // List.Sort is not stable, and after a sort, later trimming removes the entries at
                // the front of the sorted order rather than the oldest ones.
                lines.Sort();
            }
        }

        public void Clear()
        {
            lock (llock)
            {
                lines.Clear();
            }
        }
    }
}
