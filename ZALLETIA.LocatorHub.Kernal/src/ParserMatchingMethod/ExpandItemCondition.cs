/*
 * Defines pluggable tests that decide whether a parse element counts as fully matched and whether
 * parsing of it should go on. Three simple variants return a fixed continue flag set at
 * construction. They test, in turn, the text left to parse, the current match, or nothing at all.
 * The vague-word variant checks whether a low-content element is followed by the placeholder of an
 * allowed partner parser. Of the variants here, only that one reports EvaluateAsTooVague as true.
 */
#region Using Directives

using System;
using System.Collections.Generic;

#endregion

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public abstract class IsFullyMatchedCondition
    {


        public abstract bool IsFullyMatched(StackElement inMatchElement);

        public abstract bool ContinueParsingEntry(StackElement inMatchElement);
        
        public virtual bool EvaluateAsTooVague
        {
            get
            {
                return false;
            }
        }
    }

    public class IsFullyMatchedConditionStartsWith : IsFullyMatchedCondition
    {
        private List<string> checks;
        private bool _Continue;

        public IsFullyMatchedConditionStartsWith(string[] items, bool inContinue)
        {
            checks = new List<string>(items);
            _Continue = inContinue;
        }

        public override bool IsFullyMatched(StackElement inMatchElement)
        {
            foreach (string s in checks)
            {
                
                // Returns true as soon as the remaining text begins with any listed prefix; an
                // empty list gives false.
                if (inMatchElement.NextParseString.StartsWith(s))
                {
                    return true;
                }
            }

            return false;
        }
 
        public override bool ContinueParsingEntry(StackElement inMatchElement)
        {
            return _Continue;
        }
    }
    public class IsFullyMatchedConditionNoCheck : IsFullyMatchedCondition
    {
      private bool _Continue;

        public IsFullyMatchedConditionNoCheck( bool inContinue)
        {
            _Continue = inContinue;   
        }

        public override bool IsFullyMatched(StackElement inMatchElement)
        {
            // Every element is accepted, whatever its content.
            return true;
        }

        public override bool ContinueParsingEntry(StackElement inMatchElement)
        {
            return _Continue;
        }
    }

    public class IsFullyMatchedConditionDoesNotContainWildcards : IsFullyMatchedCondition
    {
        private List<string> checks;
        private bool _Continue;

        public IsFullyMatchedConditionDoesNotContainWildcards(bool inContinue)
        {
            _Continue = inContinue;
        }


        public override bool IsFullyMatched(StackElement inMatchElement)
        {
            string s = inMatchElement.CurrentMatchString;
            
            // Any '*' or '?' in the current match, as in "HIGH*", marks a wildcard pattern, so the
            // match is not treated as full.
            if( s.IndexOfAny(new char[]{'*' ,'?'}) >=0)
            {
                return false;
            }
            return true;

        }

        public override bool ContinueParsingEntry(StackElement inMatchElement)
        {
            return _Continue;
        }
    }

    public class IsNotFullyMatchedIfWordsAreVague : IsFullyMatchedCondition
    {
        private string[] _VagueWords;
        private string[] _AllowedPairParsers;
        private string _PostcodeParser;

        public IsNotFullyMatchedIfWordsAreVague(string[] inVagueWords, string[] inAllowedPairParsers, string inPostcodeParser)
        {
            _VagueWords = inVagueWords;
            _PostcodeParser = inPostcodeParser;
            _AllowedPairParsers = inAllowedPairParsers;
        }

        public override bool ContinueParsingEntry(StackElement inMatchElement)
        {
            return true;
        }


        /// <summary>
        /// An element that is not low-content is always fully matched. A low-content element is
        /// fully matched only when the text left to parse holds the placeholder of an allowed
        /// partner parser other than its own. If that partner is the postcode parser, the outermost
        /// postcode ancestor must also exist and contain no wildcard. With no vague words
        /// configured, the loop never runs and the result is true.
        /// </summary>
        public override bool IsFullyMatched(StackElement inMatchElement)
        {
            StackElement element=null;
            foreach (string s in _VagueWords)
            {
                // Allow Exact match to skip these sorts of tests. Assume the user/designer know what they are doing.
                if (inMatchElement.IsLowContentElement)
                {
                    // Padding with spaces lets " @@X " match a placeholder at the very start or
                    // end, and keeps it from matching inside a longer token such as "@@XY". For
                    // "@@P HIGH ST", the padded text " @@P HIGH ST " contains " @@P ".
                    string nextstring = " " + inMatchElement.NextParseString + " ";
                    foreach (string parser in _AllowedPairParsers)
                    {
                        // A parser cannot pair with itself, so its own letter is skipped.
                        if (inMatchElement.OwnerParser.ParserLetter.ToString() != parser)
                        {
                            if (nextstring.IndexOf(" @@" + parser + " ") >= 0)
                            {
                                if (parser == _PostcodeParser)
                                {
                                    if (element == null) //extract only once for performance
                                    {
                                        StackElement el = inMatchElement;
                                        while (el != null)
                                        {
                                            if (el.OwnerParser.ParserLetter.ToString() == _PostcodeParser)
                                            {
                                                // Keeps the outermost postcode value
                                                element = el;
                                            }
                                            el = el.Parent;
                                        }
                                    }
                                    // A missing postcode ancestor, or one still holding a
                                    // wildcard, is not specific enough, so this partner is ignored
                                    // and the next one is tried.
                                    if ((element == null) || element.CurrentMatchString.IndexOfAny(new char[2] { '?', '*' }) >= 0)
                                    {
                                        continue;
                                    }
                                    // The postcode is complete and specific, which should be sufficient to overcome two vague items
                                }
                                return true; // it means that one of the parse types is allowed and the next patch string has that particular sort of parser beginning next, which means it is almost complete and not actually vague.
                            }
                        }
                    }
                    // No partner placeholder qualified, so the low-content element counts as too
                    // vague.
                    return false;
                }
            }
            return true; // exact match was done, do not worry.
        }

        /// <summary>
        /// Marks this condition as a vagueness test; the base class returns false.
        /// </summary>
        public override bool EvaluateAsTooVague
        {
            get
            {
                return true;
            }
        }
    }
}
