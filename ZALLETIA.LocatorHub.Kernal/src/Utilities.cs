/*
 * Provides static helpers: one keeps the table names that end with a dataset suffix and strips
 * that suffix, and another reads an enum value's Description attribute.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Reflection;

namespace ZALLETIA.LocatorHub.Kernal
{
    public static class Utilities
    {
        public static List<string> GetFilteredTableList(List<string> FoundTables, string datasetIdentifier)
        {
            List<string> newTablelist = new List<string>();
            int count = FoundTables.Count;

            for (int i = 0; i < count; i++)
            {
                if (FoundTables[i].EndsWith(datasetIdentifier))
                {
                    // Replace removes every occurrence, not only the trailing one, so "ab_x_x"
                    // with "_x" gives "ab".
                    string newStr = FoundTables[i].Replace(datasetIdentifier, "");
                    newTablelist.Add(newStr);
                }
            }

            return newTablelist;
        }

        public static string GetEnumDesc(Enum e)
        {
            FieldInfo fi = e.GetType().GetField(e.ToString());

            DescriptionAttribute[] attributes =
            (DescriptionAttribute[])fi.GetCustomAttributes(typeof(DescriptionAttribute), false);

            // Only the first Description attribute is used; without one, the value's name from
            // ToString is returned.
            if (attributes.Length > 0)
                return attributes[0].Description;
            else
                return e.ToString();
        }
    }
}
