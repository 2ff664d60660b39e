/*
 * Validation rules that NonMatchingItemParser applies to each candidate, dropping any element for
 * which IsValidEntry returns false. Both rules here look only at the digits 0-9 in the current
 * match string.
 */
#region Using Directives

using System;

#endregion

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public abstract class ParseValidationCondition
    {
        public abstract bool IsValidEntry(StackElement element);
    }

    public class CannotStartWithNumberParseValidationCondition : ParseValidationCondition
    {
        private static char[] numbers = new char[]{'0', '1', '2', '3', '4', '5', '6', '7', '8', '9'};
    
        public override bool IsValidEntry(StackElement element)
        {
            // Position 0 means the first character is a digit, so "12 HIGH ST" fails and "HIGH ST
            // 12" passes.
            if (element.CurrentMatchString.IndexOfAny(numbers) == 0)
            {
                return false;
            }
            return true;
        }
    }

    public class CannotContainNumericParseValidationCondition : ParseValidationCondition
    {
        private static char[] numbers = new char[]{'0', '1', '2', '3', '4', '5', '6', '7', '8', '9'};

        public override bool IsValidEntry(StackElement element)
        {
            // Any digit anywhere fails, so "FLAT 2B" is rejected.
            if (element.CurrentMatchString.IndexOfAny(numbers) >= 0)
            {
                return false;
            }
            return true;
        }
    }
}
