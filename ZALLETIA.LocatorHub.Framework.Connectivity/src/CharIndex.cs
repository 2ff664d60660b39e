/*
 * Defines a two-argument scalar SQL function named CHARINDEX for SQLite.
 */
using System;
using System.Data.SQLite;

namespace ZALLETIA.LocatorHub.Framework.Connectivity

{
    [SQLiteFunction(Name = "CHARINDEX", Arguments = 2, FuncType = FunctionType.Scalar)]
    class CharIndex : SQLiteFunction
    {

        public override object Invoke(object[] args)
        {
           
            // Gives a 1-based position, so CHARINDEX('b','abc') returns 2, and a needle that is
            // not found gives -1+1 = 0.
            return  Convert.ToString(args[1]).IndexOf(Convert.ToString(args[0]))+1;
                
        }

    }
}
