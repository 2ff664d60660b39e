/*
 * Represents a node of the parse search tree: the text still to parse, the text its owner parser
 * matched, full-match and expanded flags, an SQL select condition, and a Parent link. A branch is
 * the chain from an element up through its parents. Option scores keep the best score per option
 * id and raise MaxScore. Clone copies every field into a new element with the same parent but
 * shares the option-score dictionary with the original.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Data.Odbc;
using System.Xml.Serialization;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    /// <summary>
    /// Representation of an item on the stack used for parsing the search query.
    /// </summary>
    public class StackElement
    {
        /// <summary>
        /// Highest score passed to AddOptionScore, unless set directly. It starts at 0, so negative
        /// scores never raise it.
        /// </summary>
        private double _MaxScore;

        private Parser _OwnerParser;
        private string _NextParseString;
        private string _CurrentMatchString;
        private Boolean _IsFullyMatched;
        private Boolean _HasBeenExpanded;
        /// <summary>
        /// Empty for elements built with the parameterless constructor. Parsers set it on
        /// expansion, as PostcodeOutcodeFieldParser does with its OUTCODE clause.
        /// </summary>
        private string _SelectCondition = "";
        Boolean _IsLowContentElement;			// Determines whether the stack element can be used to outvote higher content postcode element when later on tie-breaking.
        
        private StackElement _Parent;

        private Dictionary<string, double> _OptionScores = new Dictionary<string, double>();

        /// <summary>
        /// -1 is the starting value. Within this class it is only copied by Clone.
        /// </summary>
        private double _OverrideScore = -1;

        public StackElement()
        {
        }

        /// <summary>
        /// Pass null as the parent for a root element. The Parent chain is what
        /// GetParentRelatedElement walks and what SimilarQueryManager builds its keys from.
        /// </summary>
        public StackElement(string inNextParseString, string inCurrentMatchString, Boolean inIsFullyMatched, Boolean inHasBeenExpanded,
                            StackElement inParent, string inSelectCondition,
                            Parser inOwner)
        {
            _NextParseString=inNextParseString;
            _CurrentMatchString = inCurrentMatchString;
            _IsFullyMatched=inIsFullyMatched;
            _HasBeenExpanded = inHasBeenExpanded;
            _Parent = inParent;
            _SelectCondition = inSelectCondition;
            _OwnerParser = inOwner;            
        }

        // Maximum score achievable by this item
        public double MaxScore { get { return _MaxScore; } set { _MaxScore=value; } }
        public double OverrideScore { get { return _OverrideScore; } set { _OverrideScore=value; } }
        public Parser OwnerParser { get { return _OwnerParser; } }
        public string NextParseString { set { _NextParseString=value; } get { return _NextParseString; } }
        public string CurrentMatchString { set { _CurrentMatchString=value; } get { return _CurrentMatchString; } }
        public Boolean IsFullyMatched { set { _IsFullyMatched=value; } get { return _IsFullyMatched; } }
        public Boolean HasBeenExpanded { set { _HasBeenExpanded=value; } get { return _HasBeenExpanded; } }
        public Boolean IsLowContentElement { set { _IsLowContentElement=value; } get { return _IsLowContentElement; } }
        public string SelectCondition { set { _SelectCondition = value; } get { return _SelectCondition; } }
        public StackElement Parent { set { _Parent = value; } get { return _Parent; } }
        

        public StackElement GetParentRelatedElement(char inElementLetter)
        {
            // Returns the first element on the path from this one upwards whose owner parser has
            // the given letter, or null if none does. Every element on the path needs an
            // OwnerParser, which the parameterless constructor leaves null.
            StackElement pElement = this;
            while (pElement!=null)
            {
                if (pElement.OwnerParser.ParserLetter==inElementLetter)
                {
                    return pElement;
                }
                else
                    pElement = pElement.Parent;
            }
            return null;
        }


        // Add the score for the option
        // Options are an AND to the overall score of the branch
        public void AddOptionScore(string inId, double dScore)
        {
            // Each id keeps only its own best score, while MaxScore tracks the best across all
            // ids. For example, adding ('a',40), ('b',70) and ('a',30) leaves a=40, b=70 and
            // MaxScore 70.
            if (dScore > _MaxScore) _MaxScore = dScore;

            if (_OptionScores.ContainsKey(inId))
            {
                if (dScore > _OptionScores[inId]) _OptionScores[inId]=dScore;
            }
            else
            {
                _OptionScores.Add(inId, dScore);
            }
        }
        public double Score(string inId)
        {
            // An unknown id scores 0 rather than throwing.
            if (_OptionScores.ContainsKey(inId))
            {
                return _OptionScores[inId];
            }
            else
            {
                return 0;
            }
        }

        // create clone of the current item.
        public StackElement Clone()
        {
            StackElement clone=new StackElement();
            clone._NextParseString=_NextParseString;
            clone._CurrentMatchString=_CurrentMatchString;
            clone._IsFullyMatched=_IsFullyMatched;
            clone._HasBeenExpanded=_HasBeenExpanded;
            clone._SelectCondition=_SelectCondition;
            clone._Parent=_Parent;
            // The dictionary reference is shared, so AddOptionScore on the clone also changes the
            // original's option scores. MaxScore, by contrast, is copied and can then differ
            // between the two.
            clone._OptionScores=_OptionScores;
            clone._MaxScore=_MaxScore;
            clone._OwnerParser=_OwnerParser;
            clone.OverrideScore=_OverrideScore;
            clone.IsLowContentElement=_IsLowContentElement;

            return clone;
        }
    }
}
