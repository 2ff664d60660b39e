/*
 * Defines a one-argument scalar SQL function named SQRT for SQLite.
 */
using System;
using System.Data.SQLite;

namespace ZALLETIA.LocatorHub.Framework.Connectivity

{
    [SQLiteFunction(Name = "SQRT", Arguments = 1, FuncType = FunctionType.Scalar)]
    class SqrtFunction : SQLiteFunction
    {

        public override object Invoke(object[] args)
        {

            // Math.Sqrt returns NaN for a negative input instead of throwing.
            return Math.Sqrt(Convert.ToDouble(args[0]));

        }

    }
}
