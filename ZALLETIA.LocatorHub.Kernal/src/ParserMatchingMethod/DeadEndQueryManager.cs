/*
 * Remembers parse branches that led nowhere so that later branches can be skipped. Both methods
 * turn a StackElement into a key by walking up its Parent chain and appending "identity=match:"
 * for each element whose match string is not empty. For example, an element matching "HIGH ST"
 * under one matching "LEEDS" gives "Street=HIGH ST:Town=LEEDS:" when the parsers are identified as
 * Street and Town. AddDeadEndBranch stores the whole key once. IsDeadEndBranch reports a hit on
 * any partial key it builds along the way.
 */
#region Using directives

using System;
using System.Collections.Generic;

#endregion

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public class DeadEndQueryManager
    {
        private List<string> _DeadEnds = new List<string>();

        public void AddDeadEndBranch(StackElement inElement)
        {
            StackElement parser = inElement;
            string s = "";
            while (parser != null)
            {
                if (!string.IsNullOrEmpty(parser.CurrentMatchString))
                {
                    s = s + parser.OwnerParser.ParserIdentity + "=" + parser.CurrentMatchString + ":";
                }
                parser = parser.Parent;
            }

            if (!_DeadEnds.Contains(s))
            {
                _DeadEnds.Add(s);
            }
        }

        public bool IsDeadEndBranch(StackElement inElement)
        {
            StackElement parser = inElement;
            string s = "";
            while (parser != null)
            {
                if (!string.IsNullOrEmpty(parser.CurrentMatchString))
                {
                    s = s + parser.OwnerParser.ParserIdentity + "=" + parser.CurrentMatchString + ":";
                }
                // The check runs after each element, so a stored key that equals only the lower
                // part of this chain already counts as a dead end, and the walk stops there.
                if (_DeadEnds.Contains(s))
                {
                    return true;
                }
                parser = parser.Parent;
            }
            return false;
        }
    }
}
