/*
 * Orders types by inheritance depth, so an ascending sort puts base types before the types derived
 * from them.
 */
using System;
using System.Collections.Generic;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal class TypeDepthComparer : IComparer<Type>
    {
        /// <summary>
        /// Depth counts BaseType steps: object, interfaces and null all count 0, and a class
        /// derived directly from object counts 1. A negative result means x is shallower than y.
        /// </summary>
        public int Compare(Type x, Type y)
        {
            int xDepth = 0;
            int yDepth = 0;
            if (x != null)
            {
                Type b = x;
                while((b = b.BaseType) != null)
                {
                    xDepth++;
                }
            }
            if (y != null)
            {
                Type b = y;
                while ((b = b.BaseType) != null)
                {
                    yDepth++;
                }
            }

            return xDepth - yDepth;
        }
    }
}
