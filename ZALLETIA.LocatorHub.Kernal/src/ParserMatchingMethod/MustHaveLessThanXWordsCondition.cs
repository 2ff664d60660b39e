/*
 * Rejects a candidate whose match text has the configured word count or more; with 3, a two-word
 * match passes and a three-word match fails.
 */
namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public class MustHaveLessThanXWordsCondition : ParseValidationCondition
    {
        private int _NoWords = 10;

        public MustHaveLessThanXWordsCondition(int noWords)
        {
            _NoWords = noWords;
        }

        public override bool IsValidEntry(StackElement element)
        {
            if (ZALLETIA.LocatorHub.Framework.Text.TextAlgorithm.WordCount(element.CurrentMatchString) >= _NoWords)
            {
                return false;
            }

            return true;
        }
    }
}
