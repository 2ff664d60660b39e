using System.Collections.Generic;
using System.Data;
using ZALLETIA.LocatorHub.Client;
using ZALLETIA.LocatorHub.DataManipulation;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    /// <summary>
    /// The base class for all Parsers
    /// </summary>
    public class Parser
    {
        private ParserDiagnosticTrace _LastTrace;
        private double _FieldRelevance;
        private string _ParserIdentity;
        private char _ParserLetter;
        private TargetLogic _Target;
        private bool _CanGetFullResultTable;

        /// <summary>
        /// Parser Constructor
        /// </summary>
        /// <param name="inIdentity">Parser identity</param>
        /// <param name="inTargetLogic">Target logic</param>
        /// <param name="inLetter">Parser letter</param>
        /// <param name="inFieldRelevance">Field relevance</param>
        /// <param name="inTrace">Diagnostic trace instance</param>
        public Parser(string inIdentity, TargetLogic inTargetLogic, char inLetter, double inFieldRelevance, ParserDiagnosticTrace inTrace)
        {
            _ParserIdentity = inIdentity;
            _Target = inTargetLogic;
            _ParserLetter = inLetter;
            _LastTrace = inTrace;
            _FieldRelevance = inFieldRelevance;
        }

        /// <summary>
        /// Diagnostic trace instance
        /// </summary>
        public ParserDiagnosticTrace LastTrace
        {
            get
            {
                return _LastTrace;
            }
        }

        /// <summary>
        /// Gets or sets the parser field calculation relevance factor
        /// </summary>
        public double FieldRelevance
        {
            get
            {
                return _FieldRelevance;
            }
            set
            {
                _FieldRelevance = value;
            }
        }

        /// <summary>
        /// Gets the parser identity
        /// </summary>
        public string ParserIdentity
        {
            get
            {
                return _ParserIdentity;
            }
        }

        /// <summary>
        /// Gets the parser letter
        /// </summary>
        public char ParserLetter
        {
            get
            {
                return _ParserLetter;
            }
        }

        /// <summary>
        /// Gets the target logic
        /// </summary>
        public TargetLogic Target
        {
            get
            {
                return _Target;
            }
        }

        /// <summary>
        /// Database connection
        /// </summary>
        protected LocatorHub.Framework.Connectivity.DataConnection Connection
        {
            get
            {
                return Target.ConnectedDatabase();
            }
        }

        /// <summary>
        /// Different parsers may expand the result in different ways. This method is called after an item has
        /// been pushed onto the stack.
        /// </summary>
        /// <param name="MatchString">If using space-delimeted parsers the matched string will be given here</param>
        /// <param name="inParentElement">Element to expand from</param>
        /// <param name="inCurrentParserStack">Current parser stack</param>
        /// <param name="inContext">Operation context</param>
        public virtual void Parse(string MatchString, StackElement inParentElement, Stack<StackElement> inCurrentParserStack, OperationContext inContext)
        {
            //# This method has to be overidden
        }

        /// <summary>
        /// Pops an item off the stack, and expands it if it has not been previously expanded
        /// Just calls this.ExpandItem .
        /// </summary>
        /// <param name="inCurrentParserStack">Current parser stack</param>
        /// <param name="inContext">Operation Context</param>
        /// <returns></returns>
        public virtual StackElement Pop(Stack<StackElement> inCurrentParserStack, OperationContext inContext)
        {
            StackElement CurrentParserItemElement = null;
            if (inCurrentParserStack.Count > 0)
            {
                CurrentParserItemElement = inCurrentParserStack.Pop();
                // Unexpanded elements are expanded and discarded, and popping continues until an
                // already expanded element is found; ExpandItem may push new elements that are
                // popped in turn.
                while (!CurrentParserItemElement.HasBeenExpanded)
                {
                    ExpandItem(CurrentParserItemElement, inContext, inCurrentParserStack);
                    // Cleared so that an empty stack after expansion returns null rather than the
                    // unexpanded element.
                    CurrentParserItemElement = null;
                    if (inCurrentParserStack.Count == 0)
                    {
                        // Returning null here means no expanded element remained on the stack.
                        break;
                    }
                    CurrentParserItemElement = inCurrentParserStack.Pop();
                }
            }
            return CurrentParserItemElement;
        }

        /// <summary>
        /// If true, this parser may implement ExpandItemAsResult
        /// </summary>
        public bool CanGetFullResultTable
        {
            set
            {
                _CanGetFullResultTable = value;
            }
            get
            {
                return _CanGetFullResultTable;
            }
        }

        /// <summary>
        /// This method overridable expands an item which has been popup
        /// </summary>
        /// <param name="inItem">The item on the stack</param>
        /// <param name="inContext">Current operation context</param>
        /// <param name="inCurrentParserStack">Current parser stack</param>
        public virtual void ExpandItem(StackElement inItem, OperationContext inContext, Stack<StackElement> inCurrentParserStack)
        {
        }

        /// <summary>
        /// Expands an item a the valid candidate set. The expansion method used in this call
        /// will expand the current stack element to return any valid candidate result as expected at the
        /// core kernal fetch output.
        /// </summary>
        /// <param name="inItem">Item on the stack</param>
        /// <param name="inContext">The current operation context</param>
        /// <param name="FoundRecords">Found candidate matches are returned as a list of Dictionary[string,object] where string is the column name and object is
        /// the value.</param>
        /// <param name="inRequiredColumns">Column collection of required columns.</param>
        /// <returns></returns>
        public virtual bool ExpandItemAsResult(StackElement inItem, OperationContext inContext, List<Dictionary<string, object>> FoundRecords, DataColumnCollection inRequiredColumns)
        {
            // The base parser does not expand to results; overriders return true when the
            // candidate set is too large.
            return false;
        }

        /// <summary>
        /// Returns a positive score if the provided StackElement item matches the candidate entry.
        /// For all other items return 0.
        /// </summary>
        /// <param name="inItem">Current StackElement</param>
        /// <param name="vals">In-memory candidate record from a record currently considered a valid candidate.</param>
        /// <param name="CurrentParsedEntry">Left to right parsed text</param>
        /// <returns></returns>
        public virtual double StackElementScore(StackElement inItem, Dictionary<string, object> vals, ref string CurrentParsedEntry)
        {
            // A score of zero or less marks the candidate as not conforming to this element when
            // filtering cached results.
            return 0;
        }

        /// <summary>
        /// Returns a positive score if the provided StackElement item matches the candidate entry.
        /// For all other items return 0.
        /// </summary>
        /// <param name="inItem">Current StackElement</param>
        /// <param name="inRow">In-memory candidate record from a record currently considered a valid candidate.</param>
        /// <param name="CurrentParsedEntry">Left to right parsed text</param>
        /// <returns></returns>
        public virtual double StackElementScore(StackElement inItem, DataRow inRow, ref string CurrentParsedEntry)
        {
            return 0;
        }

        /// <summary>
        /// True if this parser will produce additional SelectCondition(s) - so that the where clause of the resulting
        /// SQL is {BaseWhere} AND {AccumulatedStackBuildingWhereClause} and thereby BuildReselectClause should be then called
        /// with all parser matches fixed.
        /// </summary>
        public virtual bool RequiresClauseBuilding
        {
            get
            {
                // Parsers returning true are asked for BuildReselectClause instead of using their
                // element's SelectCondition when building the candidate WHERE clause.
                return false;
            }
        }

        /// <summary>
        /// True if this element is a low content condition for the current operation.
        /// </summary>
        /// <param name="inElement">Current Element</param>
        /// <param name="inContext">Operation Context</param>
        /// <returns></returns>
        public virtual bool IsLowContentCondition(StackElement inElement, OperationContext inContext)
        {
            return false;
        }

        /// <summary>
        /// Builds a reselect clause used to get the complete candidate match from a result item.
        /// </summary>
        /// <param name="inRootElement">Root element of a candidate result set</param>
        /// <param name="inClauseElement">The current clause element for which to build the reselect condition</param>
        /// <param name="inClausePurpose">Purpose of clause to be returned.</param>
        /// <returns>SQL Reselect where clause</returns>
        public virtual string BuildReselectClause(StackElement inRootElement, StackElement inClauseElement, TypeOfReselectClause inClausePurpose)
        {
            // An empty clause adds no condition and consumes no join alias.
            return "";
        }
    }
}
