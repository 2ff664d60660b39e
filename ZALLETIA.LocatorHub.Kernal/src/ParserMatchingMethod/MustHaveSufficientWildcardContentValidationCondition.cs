/*
 * Rejects wildcard-heavy candidates: a lone "*" or "?", any match starting with "*", and any match
 * under four characters containing "*". So "AB*" fails while "ABC*" passes.
 */
using System;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public class MustHaveSufficientWildcardContentValidationCondition : ParseValidationCondition
    {
        public override bool IsValidEntry(StackElement element)
        {
            if (element.CurrentMatchString == "*")
            {
                return false;
            }
            if (element.CurrentMatchString == "?")
            {
                return false;
            }
            // Short strings that hold '?' but no '*', such as "A?", still pass this test.
            if (element.CurrentMatchString.Length < 4)
            {
                // if there is a * we need to say no!

                if (element.CurrentMatchString.IndexOf('*') >= 0)
                {
                    return false;
                }

            }

            if (element.CurrentMatchString.StartsWith("*"))
            {
                return false;
            }


            return true;
        }
    }
}
