/*
 * Rejects a candidate whose first or last space-separated word looks like a house number, meaning
 * all digits, optionally ending in one non-digit character.
 */
using System;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public class CannotStartOrEndWithNumberCondition : ParseValidationCondition
    {
        public override bool IsValidEntry(StackElement element)
        {
            string[] ws = element.CurrentMatchString.Split(' ');

            if (IsHouseNumberStyle(ws[0]))
            {
                return false;
                    
            }
            // A one-word match was already tested as the first word, so the last word is only
            // checked when there are two or more words.
            if (ws.Length > 1)
            {
                if (IsHouseNumberStyle(ws[ws.Length - 1]))
                {
                    return false;

                }
            }
            return true;
                
        }

        /// <summary>
        /// Examples: "12" and "12A" are number style, while "A", "1A2" and an empty word are not.
        /// </summary>
        private bool IsHouseNumberStyle(string theword)
        {
            if (string.IsNullOrEmpty(theword))
            {
                return false;
            }

            for (int i = 0; i <= theword.Length - 1; i++)
            {
                if (!Char.IsDigit(theword[i]))
                {
                    if (i != theword.Length - 1)
                    {
                        return false;
                    }
                }
            }

            if (theword.Length == 1 && !Char.IsDigit(theword[0]))
            {
                return false;
            }

            return true;
        }



    }
}
