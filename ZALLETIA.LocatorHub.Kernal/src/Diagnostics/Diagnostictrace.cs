/*
 * Builds a plain-text trace of one locator operation. InitialiseTrace starts the clock and records
 * the operation's arguments. The database hooks and ExpandedBundleRec then add to shared counters,
 * timers and a per-query log. TerminateTrace appends a timing summary and the query log twice,
 * first sorted by execution time and then in call order, and CompletedTraceData returns the text.
 * InitialiseTrace must run first, because most methods use the builders without a null check; it
 * replaces both builders but leaves the counters and timers as they were.
 */
using System;
using System.Diagnostics;
using System.Collections;
using System.Text;

namespace ZALLETIA.LocatorHub.Kernal.Diagnostics
{
    public class DiagnosticTrace : IDisposable
    {
        /// <summary>
        /// Holds the whole trace text; it is null until InitialiseTrace runs, which
        /// ExceptionOccured, ExceptionOccuredExecutingDatabaseQuery and CompletedTraceData check
        /// for.
        /// </summary>
        protected System.Text.StringBuilder TraceBuilder;
        protected System.DateTime Started;
        private System.DateTime _OpenDatabaseBegin;
        private int _CountQueries;
        private int _CountCachedQueries;
        private int _CountDerivedQueries;
        /// <summary>
        /// Running total across every BeginOpenDatabase/EndOpenDatabase pair, so several opens in
        /// one operation add up.
        /// </summary>
        protected double DateBaseOpenTimeSecs;
        protected double _DatabaseOperationSecs;
        private int _NoBundleRecExpansion = 0;
        private double _BundleRecTime = 0;
        /// <summary>
        /// One line per executed query in fixed-width columns: seconds padded to 15 characters,
        /// record count padded to 10, then the query text. SortExecutedQueries reads the time back
        /// from the start of each line.
        /// </summary>
        protected StringBuilder ExecutedQueries;

        /// <summary>
        /// The arguments are positional and their meaning depends on the operation, so the array
        /// must reach the highest index that case reads. Match and MergeableMatch need six, and
        /// fewer throws IndexOutOfRangeException. Operations without a case log only the operation
        /// line.
        /// </summary>
        public virtual void InitialiseTrace(TypeOfLocatorOperation inOperation, params Object[] inParameters)
        {
            TraceBuilder = new System.Text.StringBuilder(2000);
            Started = System.DateTime.Now;
            TraceBuilder.AppendLine("Operation : " + inOperation);
            switch (inOperation)
            {
                case TypeOfLocatorOperation.FetchRecord:
                    TraceBuilder.AppendLine("Arguments : " + ("MatchTerm").PadRight(25) + inParameters[0]);
                    TraceBuilder.AppendLine("            " + ("RecordId").PadRight(25) + inParameters[1]);
                    TraceBuilder.AppendLine("            " + ("RecordIdType").PadRight(25) + inParameters[2]);
                    TraceBuilder.AppendLine("            " + ("ReturnCoordinateSystem").PadRight(25) + inParameters[3]);
                    break;

                case TypeOfLocatorOperation.Geocode:
                    TraceBuilder.AppendLine("Arguments : " + ("MatchTerm").PadRight(25) + inParameters[0]);
                    TraceBuilder.AppendLine("            " + ("Query").PadRight(25) + inParameters[1]);
                    TraceBuilder.AppendLine("            " + ("UseFuzzySearch").PadRight(25) + inParameters[2]);
                    TraceBuilder.AppendLine("            " + ("ReturnCoordinateSystem").PadRight(25) + inParameters[3]);
                    break;

                case TypeOfLocatorOperation.MergeableGeocode:
                    TraceBuilder.AppendLine("Arguments : " + ("MatchTerm").PadRight(25) + inParameters[0]);
                    TraceBuilder.AppendLine("            " + ("Query").PadRight(25) + inParameters[1]);
                    TraceBuilder.AppendLine("            " + ("UseFuzzySearch").PadRight(25) + inParameters[2]);
                    break;

                case TypeOfLocatorOperation.Match:
                    TraceBuilder.AppendLine("Arguments : " + ("MatchTerm").PadRight(25) + inParameters[0]);
                    TraceBuilder.AppendLine("            " + ("Query").PadRight(25) + inParameters[1]);
                    TraceBuilder.AppendLine("            " + ("UseFuzzySearch").PadRight(25) + inParameters[2]);
                    TraceBuilder.AppendLine("            " + ("PickedItem").PadRight(25) + inParameters[3]);
                    TraceBuilder.AppendLine("            " + ("ReturnCoordinateSystem").PadRight(25) + inParameters[4]);
                    TraceBuilder.AppendLine("            " + ("CacheID").PadRight(25) + inParameters[5]);
                    break;

                case TypeOfLocatorOperation.MergeableMatch:
                    TraceBuilder.AppendLine("Arguments : " + ("MatchTerm").PadRight(25) + inParameters[0]);
                    TraceBuilder.AppendLine("            " + ("Query").PadRight(25) + inParameters[1]);
                    TraceBuilder.AppendLine("            " + ("UseFuzzySearch").PadRight(25) + inParameters[2]);
                    TraceBuilder.AppendLine("            " + ("PickedItem").PadRight(25) + inParameters[3]);
                    TraceBuilder.AppendLine("            " + ("CacheID").PadRight(25) + inParameters[4]);
                    TraceBuilder.AppendLine("            " + ("PresentationStyle").PadRight(25) + inParameters[5]);
                    break;

                case TypeOfLocatorOperation.Rectify:
                    TraceBuilder.AppendLine("Arguments : " + ("MatchTerm").PadRight(25) + inParameters[0]);
                    TraceBuilder.AppendLine("            " + ("Query").PadRight(25) + inParameters[1]);
                    TraceBuilder.AppendLine("            " + ("UseFuzzySearch").PadRight(25) + inParameters[2]);
                    TraceBuilder.AppendLine("            " + ("ReturnCoordinateSystem").PadRight(25) + inParameters[3]);
                    break;

                case TypeOfLocatorOperation.MergeableRectify:
                    TraceBuilder.AppendLine("Arguments : " + ("MatchTerm").PadRight(25) + inParameters[0]);
                    TraceBuilder.AppendLine("            " + ("Query").PadRight(25) + inParameters[1]);
                    TraceBuilder.AppendLine("            " + ("UseFuzzySearch").PadRight(25) + inParameters[2]);
                    break;

                case TypeOfLocatorOperation.ReverseGeocode:
                    TraceBuilder.AppendLine("Arguments : " + ("MatchTerm").PadRight(25) + inParameters[0]);
                    TraceBuilder.AppendLine("            " + ("X coord").PadRight(25) + inParameters[1]);
                    TraceBuilder.AppendLine("            " + ("Y coord").PadRight(25) + inParameters[2]);
                    TraceBuilder.AppendLine("            " + ("ReturnCoordinateSystem").PadRight(25) + inParameters[3]);
                    break;
            }

            // The query log is created here, so ExecutedDatabaseQuery and TerminateTrace fail with
            // NullReferenceException if called before InitialiseTrace.
            ExecutedQueries = new StringBuilder(1000);
        }

        public virtual void ExecutedDatabaseQuery(string inQuery, double inTimeSecs, int NoRecordsReturned)
        {
            _CountQueries++;
            _DatabaseOperationSecs += inTimeSecs;
            // Example: 0.25 seconds and 12 records give "0.25" padded to 15 characters, "12"
            // padded to 10, then the query. The number uses current-culture formatting, which the
            // sort later parses back.
            ExecutedQueries.AppendLine(inTimeSecs.ToString().PadRight(15, ' ') + NoRecordsReturned.ToString().PadRight(10, ' ') + inQuery);
        }

        public void ExceptionOccured(Exception ex)
        {
            // Exceptions raised before InitialiseTrace are silently dropped rather than throwing a
            // second exception.
            if (TraceBuilder == null)
            {
                return;
            }
            TraceBuilder.AppendLine("Exception Occured:");
            TraceBuilder.AppendLine(ex.Message);
            TraceBuilder.AppendLine(ex.StackTrace);
        }

        public void ExceptionOccuredExecutingDatabaseQuery(Exception ex, string sSQL)
        {
            if (TraceBuilder == null)
            {
                return;
            }
            TraceBuilder.AppendLine("Exception Occured:");
            TraceBuilder.AppendLine(ex.Message);
            TraceBuilder.AppendLine(ex.StackTrace);
            TraceBuilder.AppendLine("Whilst Executing: ");
            TraceBuilder.AppendLine(sSQL);
        }

        public void TraceMessage(string inTraceText)
        {
            // Unlike the exception methods, this has no null check and needs InitialiseTrace
            // first.
            TraceBuilder.AppendLine(inTraceText);
        }

        /// <summary>
        /// Includes a block of text each prefixed by the supplied text
        /// </summary>
        /// <param name="inMultiLine"></param>
        /// <param name="indentprefix"></param>
        public void TraceBlockText(string inMultiLine, string indentprefix)
        {
            // StringReader.ReadLine splits on \r, \n or \r\n, so each source line gets the prefix
            // once; an empty string adds nothing.
            using (System.IO.StringReader r = new System.IO.StringReader(inMultiLine))
            {
                string s = r.ReadLine();
                while (s != null)
                {
                    TraceBuilder.AppendLine(indentprefix + s);
                    s = r.ReadLine();
                }
            }
        }

        /// <summary>
        /// Only the count is kept; the query text and record count are not written to the trace.
        /// </summary>
        public virtual void UsedCachedDatabaseQuery(string inQuery, int NoRecordsReturned)
        {
            _CountCachedQueries++;
        }

        public virtual void UsedDerivedDatabaseQuery(string inQuery, int NoRecordsInSet)
        {
            _CountDerivedQueries++;
        }

        public virtual void BeginOpenDatabase()
        {
            _OpenDatabaseBegin = System.DateTime.Now;
        }

        public virtual void EndOpenDatabase()
        {
            // Measures wall-clock time since the matching BeginOpenDatabase, so calls are expected
            // in Begin/End pairs.
            TimeSpan t = System.DateTime.Now.Subtract(_OpenDatabaseBegin);
            DateBaseOpenTimeSecs += t.TotalSeconds;
        }

        public virtual void TerminateTrace()
        {
            System.DateTime Completed = System.DateTime.Now;

            TraceBuilder.AppendLine(" ");
            TraceBuilder.AppendLine("Start Time                  : " + Started.ToString());
            TraceBuilder.AppendLine("Completed Time              : " + Completed.ToString());
            TimeSpan t = Completed.Subtract(Started);
            TraceBuilder.AppendLine("Operation Time              : " + t.TotalSeconds + " seconds");
            TraceBuilder.AppendLine("Opening Database Connection : " + DateBaseOpenTimeSecs + " seconds");
            TraceBuilder.AppendLine("Time Executing Queries      : " + _DatabaseOperationSecs.ToString() + " seconds");
            TraceBuilder.AppendLine("Expansion Queries           : " + _NoBundleRecExpansion.ToString() + " Time: " + _BundleRecTime.ToString() + " seconds");
            // Total is the sum of the three kinds, for example 5 executed, 3 re-used and 2 derived
            // give 10.
            int ttlcount = _CountCachedQueries + _CountQueries + _CountDerivedQueries;
            TraceBuilder.AppendLine("Executed Queries            : " + _CountQueries.ToString());
            TraceBuilder.AppendLine("Re-used Queries             : " + _CountCachedQueries.ToString());
            TraceBuilder.AppendLine("Derived Queries             : " + _CountDerivedQueries.ToString());
            TraceBuilder.AppendLine("Total Queries               : " + ttlcount.ToString());
            TraceBuilder.AppendLine("");
            TraceBuilder.AppendLine("Sorted Database Queries:");
            // The sorted copy lists the slowest queries first; the unsorted log after it keeps
            // call order.
            TraceBuilder.Append(SortExecutedQueries(ExecutedQueries));                                   
            TraceBuilder.AppendLine("");
            TraceBuilder.AppendLine("Database Queries:");
            TraceBuilder.Append(ExecutedQueries.ToString());
        }

        /// <summary>
        /// Parses each log line's time, sorts indexes by time, then rebuilds the text from the
        /// original lines in that order. Lines are not copied into the records, only their
        /// positions.
        /// </summary>
        private string SortExecutedQueries(StringBuilder ExecutedQueries)
        {
            string sResult = "";

            if (ExecutedQueries.Length == 0)
            {
                return "";
            }

            sResult = ExecutedQueries.ToString();
            // Every logged line ends with a line break, so the split leaves a trailing empty
            // entry; for example two queries give three entries.
            string[] entries = System.Text.RegularExpressions.Regex.Split(sResult, "\r\n");
            // With fewer than two entries no line break was found, and the log is returned as is.
            if (entries.Length < 2) return ExecutedQueries.ToString();
            ArrayList sortedArray = new ArrayList(entries.Length);
            for (int i = 0; i < entries.Length; i++)
            {
                // Skips empty entries such as the trailing piece after the last line break, which
                // has no time column to parse.
                if (entries[i] != "")
                {
                    double score = System.Convert.ToDouble(entries[i].Substring(0, 14));
                    sortedArray.Add(new QueryRecord(score, i));
                }
            }

            // ArrayList.Sort is not stable, so queries with equal times may come out in any
            // relative order.
            sortedArray.Sort(new QueryRecordComparer());
            StringBuilder sBuild = new StringBuilder(ExecutedQueries.Capacity);
            foreach (QueryRecord q in sortedArray)
            {
                int j = q._IndexPosition;
                sBuild.AppendLine(entries[j]);
            }
            return sBuild.ToString();
        }


        /// <summary>
        /// Each call counts one expansion and adds its seconds, reported together on the "Expansion
        /// Queries" summary line.
        /// </summary>
        public void ExpandedBundleRec(double timesecs)
        {
            _BundleRecTime += timesecs;
            _NoBundleRecExpansion++;
        }


        /// <summary>
        /// Returns an empty string before InitialiseTrace; before TerminateTrace it returns the
        /// trace so far without the summary.
        /// </summary>
        public virtual string CompletedTraceData() 
        {
            if ( TraceBuilder == null )
            {
                return ""; 
            }

            return TraceBuilder.ToString();
        }

        #region IDisposable Members

        private bool disposed = false;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only records that disposal happened; the class holds nothing that needs releasing, so
        /// repeated calls do nothing.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                disposed = true;
            }
        }
        #endregion

        /// <summary>
        /// Pairs a query's execution time in seconds (_QueryScore) with the position of its line in
        /// the split log, so sorting records reorders lines without moving the text.
        /// </summary>
        public class QueryRecord
        {
            public double _QueryScore;
            public int _IndexPosition;

            public QueryRecord()
            {

            }
            public QueryRecord(double queryScore, int indexPosition)
            {
                _QueryScore = queryScore;
                _IndexPosition = indexPosition;
            }
        }

        /// <summary>
        /// Comparing qy against qx, the reverse of the usual order, is what makes the sort
        /// descending: x = 0.5 and y = 0.2 give -1, so 0.5 comes first.
        /// </summary>
        private class QueryRecordComparer : IComparer
        {
            // Orders query records by descending score.
            public int Compare(Object x, Object y)
            {
                QueryRecord qx = (QueryRecord)x;
                QueryRecord qy = (QueryRecord)y;
                if (qx == null && qy == null)
                {
                    return 0;
                }
                else
                    return qy._QueryScore.CompareTo(qx._QueryScore);
            }
        }  //end of nested class          
    }
}
