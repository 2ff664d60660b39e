/*
 * Stores SQL clause text keyed by a parser letter string, kept separately for each of the three
 * TypeOfReselectClause purposes. Asking for a letter that was never registered returns an empty
 * string rather than throwing.
 */
using System.Collections.Generic;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public class ReSelectionClauseLookup
    {


        /// <summary>
        /// One inner dictionary exists per purpose and each is created in the constructor. Indexing
        /// by any of those three purposes therefore always finds a dictionary.
        /// </summary>
        Dictionary<TypeOfReselectClause, Dictionary<string, string>> _Clauses = new Dictionary<TypeOfReselectClause, Dictionary<string, string>>();

        public ReSelectionClauseLookup()
        {
            _Clauses.Add(TypeOfReselectClause.ClauseUsedWhilstExpandingPickedItem, new Dictionary<string, string>());
            _Clauses.Add(TypeOfReselectClause.ClauseUsedWhilstParsing, new Dictionary<string, string>());
            _Clauses.Add(TypeOfReselectClause.ClauseUsedWhilstSelectingResult, new Dictionary<string, string>());
        }

        public void AddClauseLookup(string inLetter, string inClause)
        {
            // Registers the same clause for all three purposes. Registering a letter that is
            // already present makes Dictionary.Add throw ArgumentException.
            _Clauses[TypeOfReselectClause.ClauseUsedWhilstExpandingPickedItem].Add(inLetter, inClause);
            _Clauses[TypeOfReselectClause.ClauseUsedWhilstParsing].Add(inLetter, inClause);
            _Clauses[TypeOfReselectClause.ClauseUsedWhilstSelectingResult].Add(inLetter, inClause);
        }

        public void AddClauseLookup(string inLetter, TypeOfReselectClause inClauseType, string inClause)
        {
            // Registers the clause for a single purpose only, so the same letter can have
            // different clauses per purpose.
            _Clauses[inClauseType].Add(inLetter, inClause);
        }

        public string GetClause(string inLetter, TypeOfReselectClause inClauseType)
        {
            if (!_Clauses[inClauseType].ContainsKey(inLetter))
            {
                return "";
            }
            else
            {
                return _Clauses[inClauseType][inLetter];
            }
        }
    }
}
