/*
 * Moves values between database form, where DBNull.Value marks a missing value, and nullable .NET
 * types, and parses text into numbers or dates. Null, empty or whitespace-only text counts as
 * missing. The ParseNullable methods return C# null for it, while the AsDbNullOrValue methods and
 * ParseNullableDateTime return DBNull.Value instead.
 */
namespace ZALLETIA.LocatorHub.Framework.Text
{
    using System;

    public static class NullAndTypeCasting
    {
        public static T? ConvertFromDBNullableValue<T>(object theValue) where T : struct
        {
            // Any other value is unboxed to T?, so a boxed value of a different type, such as a
            // long when T is int, throws InvalidCastException.
            return (theValue == DBNull.Value ? default(T?) : (T?)theValue);
        }

        public static object ConvertToDBNullableValue<T>(T? theValue) where T : struct
        {
            // A null argument becomes DBNull.Value; otherwise the underlying value is boxed.
            return (theValue == null ? DBNull.Value : (object)theValue.Value);
        }

        public static int? ParseNullableInt(string inText)
        {
            if (string.IsNullOrEmpty(inText))
                return null;
            // Whitespace-only text also counts as missing, but the untrimmed text is what gets
            // parsed; int.Parse accepts surrounding spaces, so " 42 " gives 42 while "4x" throws
            // FormatException.
            if (string.IsNullOrEmpty(inText.Trim()))
                return null;

            return int.Parse(inText);
        }

        public static double? ParseNullableDouble(string inText)
        {
            if (string.IsNullOrEmpty(inText))
                return null;
            if (string.IsNullOrEmpty(inText.Trim()))
                return null;

            return double.Parse(inText);
        }

        /// <summary>
        /// Returns a boxed DateTime, or DBNull.Value rather than null for blank text.
        /// </summary>
        public static object ParseNullableDateTime(string inText)
        {
            if (string.IsNullOrEmpty(inText))
                return System.DBNull.Value;
            if (string.IsNullOrEmpty(inText.Trim()))
                return System.DBNull.Value;

            return DateTime.Parse(inText);
        }

        public static object ParseDoubleAsDbNullOrValue(string inText)
        {
            if (string.IsNullOrEmpty(inText))
                return System.DBNull.Value;
            if (string.IsNullOrEmpty(inText.Trim()))
                return System.DBNull.Value;

            return double.Parse(inText);
        }

        public static object ParseIntAsDbNullOrValue(string inText)
        {
            if (string.IsNullOrEmpty(inText))
                return System.DBNull.Value;
            if (string.IsNullOrEmpty(inText.Trim()))
                return System.DBNull.Value;

            return int.Parse(inText);
        }

        public static object ParseDateTimeAsDbNullOrValue(string inText)
        {
            if (string.IsNullOrEmpty(inText))
                return System.DBNull.Value;
            if (string.IsNullOrEmpty(inText.Trim()))
                return System.DBNull.Value;

            return DateTime.Parse(inText);
        }

        public static object ParseStringAsDbNullOrValue(string inText)
        {
            // Only null or empty maps to DBNull.Value here; whitespace such as "  " is returned
            // unchanged.
            if (string.IsNullOrEmpty(inText))
                return System.DBNull.Value;

            return inText;
        }

        public static object ParseDecimalAsDbNullOrValue(string inText)
        {
            if (string.IsNullOrEmpty(inText))
                return System.DBNull.Value;
            if (string.IsNullOrEmpty(inText.Trim()))
                return System.DBNull.Value;

            return decimal.Parse(inText);
        }

    }

}
