/*
 * Diagnostic trace that adds a text log of parse-tree traversal to the base trace. InitialiseTrace
 * must run first, because every logging method reads ParserMap, which is created there. Each
 * logging method appends a labelled line showing the element's parent chain until the log reaches
 * MAX_TRACE_SIZE characters. After that, one truncation notice is written and later entries are
 * dropped. CompletedTraceData appends the log to the base trace output.
 */
#region Using Directives

using System;
using System.Text;
using System.Diagnostics;
using ZALLETIA.LocatorHub.Kernal.Diagnostics;

#endregion

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public class ParserDiagnosticTrace : DiagnosticTrace
    {
        /// <summary>
        /// The limit counts characters in the StringBuilder, not bytes. It is checked before
        /// appending, so the log can exceed it by the length of the last line written.
        /// </summary>
        private const int MAX_TRACE_SIZE = 25000000;
		
		private StringBuilder ParserMap = null;
        /// <summary>
        /// Shared by all five logging methods, so the truncation notice appears once for the life
        /// of the instance; InitialiseTrace does not reset it.
        /// </summary>
        private bool _HasShownOverflowMessage = false;
        private bool disposed = false;

        public override void InitialiseTrace(TypeOfLocatorOperation inOperation, object[] inParameters)
        {
            // Each call starts a new empty log with an initial capacity of 10000 characters,
            // discarding any earlier one.
            ParserMap = new StringBuilder(10000);
            base.InitialiseTrace(inOperation, inParameters);
        }

        public void StackEntryAdded(StackElement inElement)
        {
            if (ParserMap.Length < MAX_TRACE_SIZE)
            {
                ParserMap.AppendLine("New: " + BuildElementName(inElement));
            }
            else
            {
                if (!_HasShownOverflowMessage)
                {
                    ParserMap.AppendLine("");
                    ParserMap.AppendLine("Trace has reached maximum size. The remaining trace has been truncated.");
                    _HasShownOverflowMessage = true;
                }
            }
        }

        public void StackEntryRemoved(StackElement inElement, string inReason)
        {
            if (ParserMap.Length < MAX_TRACE_SIZE)
            {
                ParserMap.AppendLine("Removed: " + inReason + " " + BuildElementName(inElement));
            }
            else
            {
                if (!_HasShownOverflowMessage)
                {
                    ParserMap.AppendLine("");
                    ParserMap.AppendLine("Trace has reached maximum size. The remaining trace has been truncated.");
                    _HasShownOverflowMessage = true;
                }
            }
        }

        public void PotentialBranchRejected(StackElement inElement, double score)
        {
            if (ParserMap.Length < MAX_TRACE_SIZE)
            {
                ParserMap.AppendLine("Potential Rejected By Score: " + score.ToString() + "  " + BuildElementName(inElement));
            }
            else
            {
                if (!_HasShownOverflowMessage)
                {
                    ParserMap.AppendLine("");
                    ParserMap.AppendLine("Trace has reached maximum size. The remaining trace has been truncated.");
                    _HasShownOverflowMessage = true;
                }
            }
        }

        public void PotentialBranchAcceptedForFurtherExpansion(StackElement inElement, double score)
        {
            if (ParserMap.Length < MAX_TRACE_SIZE)
            {
                ParserMap.AppendLine("Potential To Be Expanded: " + score.ToString() + "  " + BuildElementName(inElement));
            }
            else
            {
                if (!_HasShownOverflowMessage)
                {
                    ParserMap.AppendLine("");
                    ParserMap.AppendLine("Trace has reached maximum size. The remaining trace has been truncated.");
                    _HasShownOverflowMessage = true;
                }
            }
        }

        public void PotentialBranchTooVague(StackElement inElement, double score)
        {
            if (ParserMap.Length < MAX_TRACE_SIZE)
            {
                ParserMap.AppendLine("Potential Too Vague: " + score.ToString() + "  " + BuildElementName(inElement));
            }
            else
            {
                if (!_HasShownOverflowMessage)
                {
                    ParserMap.AppendLine("");
                    ParserMap.AppendLine("Trace has reached maximum size. The remaining trace has been truncated.");
                    _HasShownOverflowMessage = true;
                }
            }
        }

        /// <summary>
        /// Also records the match id and family id in brackets after the score.
        /// </summary>
        public void AcutualMatch(StackElement inElement, double score, string id, string familyid)
        {
            if (ParserMap.Length < MAX_TRACE_SIZE)
            {
                ParserMap.AppendLine("Match: " + score.ToString() + "("+id+")("+familyid+")" + BuildElementName(inElement));
            }
            else
            {
                if (!_HasShownOverflowMessage)
                {
                    ParserMap.AppendLine("");
                    ParserMap.AppendLine("Trace has reached maximum size. The remaining trace has been truncated.");
                    _HasShownOverflowMessage = true;
                }
            }
        }

        private string BuildElementName(StackElement inElement)
        {
            string s = "";
            StackElement e = inElement;
            while (e != null)
            {
                s = s + "  --> " + e.OwnerParser.ParserIdentity + " = '" + e.CurrentMatchString + "'";
                e = e.Parent;
            }
            s = s + "    (Remaining='"+inElement.NextParseString+"')";
            return s;
        }

        public override string CompletedTraceData()
        {
            string s = base.CompletedTraceData();
            // Null means InitialiseTrace never ran, and the base data is returned on its own.
            if (ParserMap != null)
            {
                s = s  + Environment.NewLine + Environment.NewLine + "Tree Traversal Trace: " + Environment.NewLine + ParserMap.ToString();
            }
            return s;
        }

        public void Dispose()
        {
            Dispose(true);
            System.GC.SuppressFinalize(this);
        }
    
        /// <summary>
        /// Only records that disposal happened; later calls see the flag and do nothing more.
        /// </summary>
        private void Dispose(bool disposing) 
        {
            if(!disposed) 
            {
                disposed = true;
            }
        }
    }
}
