/*
 * Pairs a parser with a stack of elements, both given at construction and exposed read-only. The
 * stack is held by reference, so pushes and pops through StackElements change the caller's stack.
 */
#region Using directives

using System.Collections.Generic;

#endregion

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public class ParserAndStack
    {
        private Parser _OwnerParser;
        private Stack<StackElement> _StackElements;

        public ParserAndStack(Parser inOwner, Stack<StackElement> inStack)
        {
            _OwnerParser = inOwner;
            _StackElements = inStack;
        }

        public Parser OwnerParser { get { return _OwnerParser; } }
        public Stack<StackElement> StackElements { get { return _StackElements; } }
    }
}
