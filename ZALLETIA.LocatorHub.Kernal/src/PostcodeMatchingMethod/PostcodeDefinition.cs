namespace ZALLETIA.LocatorHub.Kernal.PostcodeMatchingMethod
{
    public class PostcodeDefinition
    {
        public static string ExtractOutCode(string inPostcode)
        {
            // Extract the outward code of the postcode here
            // Output Code Can be 2, 3 or 4 characters long. Postcode can be 5, 6 or 7 characters long.
            string pc = "";
            int pos = 0;
            string outcode = "";



            // Padding to 7 guarantees Substring(0, 4) below cannot throw, e.g. "M1" becomes "M1
            // " and yields "M1  " with trailing spaces.
            pc = inPostcode.PadRight(7);

            pos = pc.IndexOf(' ');

            // A space in positions 1-3 marks the split; a leading space returns empty, otherwise
            // the first four characters are taken.
            if (pos > -1 && pos < 4)
            {
                if (pos == 0)
                {
                    return "";
                }
                else
                {
                    outcode = pc.Split(' ')[0];
                    return outcode;
                }
            }
            else
            {
                outcode = pc.Substring(0, 4);
                return outcode;
            }
        }
    }
}
