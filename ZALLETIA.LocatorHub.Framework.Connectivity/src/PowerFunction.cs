/*
 * Defines a two-argument scalar SQL function named POWER for SQLite.
 */
using System;
using System.Data.SQLite;

namespace ZALLETIA.LocatorHub.Framework.Connectivity

{
        [SQLiteFunction(Name = "POWER", Arguments = 2, FuncType = FunctionType.Scalar)]
        class PowerFunction : SQLiteFunction
        {

            public override object Invoke(object[] args)
            {

                // Both arguments are converted to double, so the result is always a double;
                // POWER(2,3) gives 8.0.
                return Math.Pow(Convert.ToDouble(args[0]), Convert.ToDouble(args[1]));

            }
    
        }
}
