using ZALLETIA.LocatorHub.Framework.Connectivity;

namespace ZALLETIA.LocatorHub.Kernal
{
    public static class ExtensionMethods
    {
        /// <summary>
        /// Checks if an object is a number.
        /// </summary>
        /// <param name="obj">Represents the object or variable.</param>
        public static bool IsNumeric(this object obj)
        {
            if (obj == null)
            {
                return false;
            }

            if (obj == System.DBNull.Value)
            {
                return false;
            }

            double d;
            return double.TryParse(obj.ToString(), out d);
        }

        public static bool IsEmpty(this string str)
        {
            return string.IsNullOrEmpty(str);
        }

        public static string ToTrimmedString(this object obj)
        {
            if (obj == null)
            {
                return string.Empty;
            }

            string str = obj.ToString();

            if (string.IsNullOrEmpty(str))
            {
                return string.Empty;
            }

            return str.Trim();
        }
        /// <summary>
        /// Returns a double value if it's valid number; otherwise the database null is returned.
        /// </summary>
        /// <param name="obj">Represents the object or variable.</param>
        public static object ToDoubleOrDBNull(this object obj)
        {
            if (obj == null)
            {
                return System.DBNull.Value;
            }

            if (obj == System.DBNull.Value)
            {
                return System.DBNull.Value;
            }

            // Empty or non-numeric text, such as a blank text field, is a database null too.
            if (obj is string && !obj.IsNumeric())
            {
                return System.DBNull.Value;
            }
            return System.Convert.ToDouble(obj);
        }

        public static double ToDouble(this object obj)
        {
            return System.Convert.ToDouble(obj);
        }

        /// <summary>
        /// Returns a date time value if it's valid date; otherwise the database null is returned.
        /// </summary>
        /// <param name="obj">Represents the object or variable.</param>
        public static object ToDateTimeOrDBNull(this object obj)
        {
            if (obj == null)
            {
                return System.DBNull.Value;
            }

            if (obj == System.DBNull.Value)
            {
                return System.DBNull.Value;
            }

            // An empty string is treated as a database null, so blank text fields do not throw.
            if (obj.ToString() == string.Empty)
            {
                return System.DBNull.Value;
            }

            return System.Convert.ToDateTime(obj);
        }

        /// <summary>
        /// Returns a date time value if it's valid date; otherwise the database null is returned.
        /// </summary>
        public static object ToDateTimeOrDBNull(this object obj, ConnectionType connectionType)
        {

            if (connectionType == ConnectionType.LocatorHubWebService)
            {
                if (obj == null)
                {
                    return System.DBNull.Value;
                }

                if (obj == System.DBNull.Value)
                {
                    return System.DBNull.Value;
                }

                if (obj.ToString() == string.Empty)
                {
                    return System.DBNull.Value;
                }

                // Ticks must lie between 0 and DateTime.MaxValue.Ticks, or the DateTime
                // constructor throws ArgumentOutOfRangeException.
                return new System.DateTime(System.Convert.ToInt64(obj));
            }
            return ToDateTimeOrDBNull(obj);
        }


        public static System.DateTime ToDateTime(this object obj)
        {
            return System.Convert.ToDateTime(obj);
        }

        /// <summary>
        /// Returns an int value if it's valid number; otherwise the database null is returned.
        /// </summary>
        /// <param name="obj">Represents the object or variable.</param>
        public static object ToIntegerOrDBNull(this object obj)
        {
            if (obj == null)
            {
                return System.DBNull.Value;
            }

            if (obj == System.DBNull.Value)
            {
                return System.DBNull.Value;
            }

            if (obj.ToString() == string.Empty)
            {
                return System.DBNull.Value;
            }

            // Convert.ToInt32 throws on non-numeric text and on values outside the int range.
            return System.Convert.ToInt32(obj);
        }

        public static int ToInteger(this object obj)
        {
            return System.Convert.ToInt32(obj);
        }
    }

}
