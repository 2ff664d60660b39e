/*
 * Rejects a parse candidate whose whole match text equals any listed string; the comparison is
 * exact and case-sensitive, and an empty list accepts every candidate.
 */
namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public class CannotEqualAnyString : ParseValidationCondition
    {
        private string[] _Disallowed;

        public CannotEqualAnyString(string[] nonallowed)
        {
            _Disallowed = nonallowed;
        }

        public override bool IsValidEntry(StackElement element)
        {
            foreach (string st in _Disallowed)
            {
                if (st == element.CurrentMatchString)
                {
                    return false;
                }
            }

            return true;
        }





    }
}
