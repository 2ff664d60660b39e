/*
 * Rejects a candidate when parser A's placeholder ("@@" plus its letter) appears after parser B's
 * in NextParseString; if either placeholder is absent, the order is not enforced.
 */
using System;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public class TermOrderValidationCondition : ParseValidationCondition
    {
        private string _A, _B;

        public TermOrderValidationCondition(string inParserLetterA, string inParserLetterB)
        {
            _A = inParserLetterA;
            _B = inParserLetterB;

        }

        public override bool IsValidEntry(StackElement stackElement)
        {
            int ptrA = stackElement.NextParseString.IndexOf("@@" + _A);
            int ptrB = stackElement.NextParseString.IndexOf("@@" + _B);

            // For example, "@@B 12 @@A" fails and "@@A 12 @@B" passes.
            if (ptrA >= 0 && ptrB >= 0 && ptrA > ptrB)
            {
                return false;
            }

            return true;
        }


    }
}
